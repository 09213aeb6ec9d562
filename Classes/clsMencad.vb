Public Class clsMencad
    Public Property Codigo_Postal As Object
    Public Property Procedencia As Object
    Public Property Zona As Object
    Public Property Terminal As Object
    Public Property Pais As Object
End Class
