Public Class MetodoPagamento
    Public Property Metodo As Object
End Class
