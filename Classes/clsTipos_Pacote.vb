Public Class clsTipos_Pacote
    Public Property Pacote As Object
    Public Property Descricao As Object
    Public Property Codigo_UPS As Object
End Class
