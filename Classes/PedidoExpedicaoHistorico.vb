''' <summary>
''' Order Guid with the Logistica.clsCaixa boxes attached to it.
''' </summary>
Public Class PedidoExpedicaoHistorico
    Public Property Pedido_Expedicao As Guid
    Public Property Caixas As List(Of Logistica.clsCaixa)
End Class
