Public Class TipoZona
    Public Property Tipo As Object
    Public Property Descricao As Object
End Class
