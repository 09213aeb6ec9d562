Public Class ContaEnvialia
End Class
