Public Class clsZonas
    Public Property Zona As Object
    Public Property Descricao As Object
End Class
