Namespace Logistica
    Public Class PedidosExpedicaoCartaPorteCaixas
    End Class
End Namespace
