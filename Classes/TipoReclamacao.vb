''' <summary>
''' Short type code paired with its description string.
''' </summary>
Public Class TipoReclamacao
    Public Property Tipo As Short
    Public Property Descricao As String
End Class
