Public Class GoExpressDAC
End Class
