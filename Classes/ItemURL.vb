Public Class ItemURL
End Class
