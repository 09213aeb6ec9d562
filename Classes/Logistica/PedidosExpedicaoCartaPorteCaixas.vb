Namespace Logistica
    ''' <summary>
    ''' Links an order Guid to a CartaPorte, by Serie and number, and one box barcode.
    ''' </summary>
    Public Class PedidosExpedicaoCartaPorteCaixas
        Public Property Pedido_Expedicao As Guid
        Public Property Carta_Porte As Integer
        Public Property Serie As String
        Public Property Barcode As String
    End Class
End Namespace
