Namespace Logistica
    ''' <summary>
    ''' Dated Estado string for one order Guid.
    ''' </summary>
    Public Class PedidoExpedicaoEstado
        Public Property ID As Guid
        Public Property Estado As String
        Public Property Data As Date
    End Class
End Namespace
