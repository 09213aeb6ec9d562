Public Class clsTipo_Servico
    Public Property Tipo As Object
    Public Property Descricao As Object
End Class
