Namespace Logistica
    ''' <summary>
    ''' Links a box barcode to a client order reference string.
    ''' </summary>
    Public Class BarCodePedidoCliente
        Public Property Barcode As String
        Public Property PedidoCliente As String
    End Class
End Namespace
