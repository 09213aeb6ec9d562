Public Class RegistoRecolha
End Class
