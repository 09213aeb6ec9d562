Public Class ContaTipsa
End Class
