Public Class RespostaInquerito
End Class
