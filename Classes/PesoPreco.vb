''' <summary>
''' Pairs a Decimal weight with a Decimal price.
''' </summary>
Public Class PesoPreco
    Public Property Peso As Decimal
    Public Property Valor As Decimal
End Class
