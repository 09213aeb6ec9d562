Public Class UtilizadorDiaRecolha
End Class
