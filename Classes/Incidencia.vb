Public Class Incidencia
End Class
