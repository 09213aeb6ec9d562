Public Class ContaRedur
End Class
