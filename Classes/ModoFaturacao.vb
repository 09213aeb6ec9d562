Public Class ModoFaturacao
End Class
