Public Class Alerta
End Class
