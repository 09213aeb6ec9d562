''' <summary>
''' Pairs a CartaPorte identifier string with a URL string.
''' </summary>
Public Class ItemURL
    Public Property CartaPorte As String
    Public Property URL As String
End Class
