''' <summary>
''' Posto code paired with its description.
''' </summary>
Public Class PostoAbastecimento
    Public Property Posto As String
    Public Property Descricao As String
End Class
