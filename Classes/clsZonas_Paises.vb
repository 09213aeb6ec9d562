Public Class clsZonas_Paises
    Public Property Servico As Object
    Public Property Zona As Object
    Public Property Pais As Object
    Public Property Cliente As Object
End Class
