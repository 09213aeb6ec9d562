Public Class CartaPorteRecolhidaErros
End Class
