Namespace Logistica
    Public Class PedidoExpedicaoEstado
        Public Property ID As Object
    End Class
End Namespace
