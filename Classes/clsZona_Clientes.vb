Public Class clsZona_Clientes
    Public Property Zona As Object
    Public Property Cliente As Object
End Class
