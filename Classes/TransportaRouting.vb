''' <summary>
''' Routing entry for a service, country and postal code: delivery office, route code, pickup
''' cut-off and window start and end times, location, RowVersion string and IsDeleted flag.
''' </summary>
Public Class TransportaRouting
    Public Property Servico As String
    Public Property DeliveryOfficeCode As String
    Public Property RouteCode As String
    Public Property PickupCutOff As Date
    Public Property PickupWindowsStart As Date
    Public Property PickupWindowsEnd As Date
    Public Property RowVersion As String
    Public Property IsDeleted As Boolean
    Public Property Pais As String
    Public Property CodigoPostal As String
    Public Property Localizacao As String
End Class
