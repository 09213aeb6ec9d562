Public Class clsTiposDestinatario
    Public Property TipoDestinatario As Object
    Public Property Descricao As Object
End Class
