''' <summary>
''' TiposMorada value paired with its description string.
''' </summary>
Public Class TipoMorada
    Public Property Tipo As TiposMorada
    Public Property Descricao As String
End Class
