''' <summary>
''' One event for an object within a booking: observations, timestamp, scan code, POD and DN links,
''' a RowVersion string and an IsDeleted flag.
''' </summary>
Public Class TransportaObjectTracking
    Public Property BookingNumber As String
    Public Property ObjectIdentifier As String
    Public Property Observations As String
    Public Property EventOn As Date
    Public Property ScanCode As String
    Public Property PODLink As String
    Public Property DNLink As String
    Public Property RowVersion As String
    Public Property IsDeleted As Boolean
End Class
