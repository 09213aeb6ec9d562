Public Class ContaGoExpress
End Class
