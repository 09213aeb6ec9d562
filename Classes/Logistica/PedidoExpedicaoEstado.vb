Namespace Logistica
    Public Class PedidoExpedicaoEstado
        Public Property ID As Guid
    End Class
End Namespace
