''' <summary>
''' Tipo code paired with its description, both held as strings.
''' </summary>
Public Class TransTalkTipo
    Public Property Tipo As String
    Public Property Descricao As String
End Class
