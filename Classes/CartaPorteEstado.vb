Public Class CartaPorteEstado
End Class
