''' <summary>
''' Groups a CartaPorte (Guid, Serie and number) with its package and error lists; neither list is
''' created here, so both start as Nothing.
''' </summary>
Public Class CartaPorteRecolhida
    Public Property ID As Guid
    Public Property Carta_Porte As Integer
    Public Property Serie As String
    Public Property Pacotes As List(Of CartaPorteRecolhidaPacote)
    Public Property Erros As List(Of CartaPorteRecolhidaErros)
End Class
