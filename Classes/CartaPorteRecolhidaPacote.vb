Public Class CartaPorteRecolhidaPacote
    Public Property ID As Object
End Class
