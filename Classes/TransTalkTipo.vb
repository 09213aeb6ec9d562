Public Class TransTalkTipo
End Class
