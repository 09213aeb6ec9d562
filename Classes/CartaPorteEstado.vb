''' <summary>
''' Pairs a CartaPorte, held here as a string, with an Estado string.
''' </summary>
Public Class CartaPorteEstado
    Public Property CartaPorte As String
    Public Property Estado As String
End Class
