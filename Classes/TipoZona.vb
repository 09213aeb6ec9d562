''' <summary>
''' Zone type with a description and its ZonaPacotes list.
''' </summary>
Public Class TipoZona
    Public Property Tipo As String
    Public Property Descricao As String
    Public Property Zonas As List(Of ZonaPacotes)
End Class
