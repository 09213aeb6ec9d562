Public Class UtilizadorOpcao
End Class
