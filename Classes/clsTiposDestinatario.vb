''' <summary>
''' Holds a recipient type code and its description.
''' </summary>
Public Class clsTiposDestinatario
    Public Property TipoDestinatario As String
    Public Property Descricao As String
End Class
