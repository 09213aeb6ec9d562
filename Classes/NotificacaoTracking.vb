Public Class NotificacaoTracking
End Class
