Public Class AlertaFaturacao
End Class
