''' <summary>
''' Lookup pair of an Extra code and its description.
''' </summary>
Public Class Extras
    Public Property Extra As String
    Public Property Descricao As String
End Class
