''' <summary>
''' Assigns one client to a zone.
''' </summary>
Public Class clsZona_Clientes
    Public Property Zona As String
    Public Property Cliente As String
End Class
