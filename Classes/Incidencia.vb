''' <summary>
''' Incidencia code with its type string and description.
''' </summary>
Public Class Incidencia
    Public Property Incidencia As String
    Public Property Tipo As String
    Public Property Descricao As String
End Class
