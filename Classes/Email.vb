Public Class Email
End Class
