Public Class SessaoPicagemCartaPorte
End Class
