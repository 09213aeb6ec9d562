Public Class PacotePesos
    Public Property Pacote As Object
    Public Property Nome As Object
End Class
