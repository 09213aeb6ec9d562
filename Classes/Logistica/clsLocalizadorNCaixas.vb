Namespace Logistica
    Public Class clsLocalizadorNCaixas
        Public Property Localizador As Object
        Public Property NCaixas As Object
        Public Property PedidoCliente As Object
    End Class
End Namespace
