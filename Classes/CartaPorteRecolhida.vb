Public Class CartaPorteRecolhida
End Class
