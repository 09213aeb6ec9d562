Public Class clsPaises
    Public Property Pais As Object
    Public Property Nome As Object
    Public Property Factura As Object
    Public Property Guia As Object
    Public Property Regra_Iva As Object
    Public Property UE As Object
End Class
