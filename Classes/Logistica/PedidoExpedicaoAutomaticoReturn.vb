Namespace Logistica
    Public Class PedidoExpedicaoAutomaticoReturn
        Public Property Pedidos As Object
        Public Property Erros As Object
    End Class
End Namespace
