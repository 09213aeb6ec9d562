Namespace Logistica
    Public Class BarCodePedidoCliente
        Public Property Barcode As Object
        Public Property PedidoCliente As Object
    End Class
End Namespace
