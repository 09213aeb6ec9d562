''' <summary>
''' Typed, described clsMorada whose Entidade Guid may be Nothing; Novo is a flag.
''' </summary>
Public Class EntidadeMorada
    Public Property Entidade As Guid?
    Public Property Tipo As TiposMorada
    Public Property Descricao As String
    Public Property Morada As clsMorada
    Public Property Novo As Boolean
End Class
