Public Class CartaPorteRecolhidaPacote
    Public Property ID As Guid
End Class
