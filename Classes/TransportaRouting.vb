Public Class TransportaRouting
    Public Property Servico As Object
    Public Property DeliveryOfficeCode As Object
    Public Property RouteCode As Object
    Public Property PickupCutOff As Object
    Public Property PickupWindowsStart As Object
    Public Property PickupWindowsEnd As Object
    Public Property RowVersion As Object
    Public Property IsDeleted As Object
    Public Property Pais As Object
    Public Property CodigoPostal As Object
    Public Property Localizacao As Object
End Class
