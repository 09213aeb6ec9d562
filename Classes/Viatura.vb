Public Class Viatura
End Class
