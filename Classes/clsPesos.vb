Public Class clsPesos
    Public Property Servico As Object
    Public Property Pacote As Object
    Public Property Peso As Object
End Class
