Namespace Logistica
    ''' <summary>
    ''' Result pairing a list of order Guids with PedidoExpedicaoAutomaticoErros entries.
    ''' </summary>
    Public Class PedidoExpedicaoAutomaticoReturn
        Public Property Pedidos As List(Of Guid)
        Public Property Erros As List(Of PedidoExpedicaoAutomaticoErros)
    End Class
End Namespace
