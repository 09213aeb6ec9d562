''' <summary>
''' Lookup pair of a Zona code and its description.
''' </summary>
Public Class Zona
    Public Property Zona As String
    Public Property Descricao As String
End Class
