Public Class UtilizadorContacto
End Class
