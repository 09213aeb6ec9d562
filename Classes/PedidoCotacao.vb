''' <summary>
''' Quote request: client, origin and destination country and postal code, an Integer volume count
''' and Decimal weight.
''' </summary>
Public Class PedidoCotacao
    Public Property Cliente As String
    Public Property PaisOrigem As String
    Public Property CodigoPostalOrigem As String
    Public Property PaisDestino As String
    Public Property CodigoPostalDestino As String
    Public Property Volumes As Integer
    Public Property Peso As Decimal
End Class
