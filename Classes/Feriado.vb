Public Class Feriado
End Class
