Public Class PicagemInvalida
End Class
