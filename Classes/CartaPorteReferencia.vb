''' <summary>
''' Maps a Referencia string to a CartaPorte, both kept as strings.
''' </summary>
Public Class CartaPorteReferencia
    Public Property Referencia As String
    Public Property CartaPorte As String
End Class
