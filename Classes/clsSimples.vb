Public Class clsSimples
    Public Property Codigo As Object
    Public Property Nome As Object
End Class
