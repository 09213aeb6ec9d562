Public Class PedidoExpedicaoHistorico
    Public Property Pedido_Expedicao As Object
    Public Property Caixas As Object
End Class
