''' <summary>
''' One error message tied to a CartaPorte by Serie and number.
''' </summary>
Public Class CartaPorteRecolhidaErros
    Public Property Carta_Porte As Integer
    Public Property Serie As String
    Public Property Erro As String
End Class
