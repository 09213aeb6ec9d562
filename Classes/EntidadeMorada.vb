Public Class EntidadeMorada
    Public Property Entidade As Object
    Public Property Tipo As Object
    Public Property Morada As Object
    Public Property Descricao As Object
    Public Property Novo As Object
End Class
