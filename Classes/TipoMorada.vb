Public Class TipoMorada
    Public Property Tipo As String
    Public Property Descricao As String
End Class
