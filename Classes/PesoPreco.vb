Public Class PesoPreco
    Public Property Peso As Object
    Public Property Valor As Object
End Class
