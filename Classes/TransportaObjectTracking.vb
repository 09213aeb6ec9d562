Public Class TransportaObjectTracking
    Public Property BookingNumber As Object
    Public Property ObjectIdentifier As Object
    Public Property Observations As Object
    Public Property EventOn As Object
    Public Property ScanCode As Object
    Public Property PODLink As Object
    Public Property DNLink As Object
    Public Property RowVersion As Object
    Public Property IsDeleted As Object
End Class
