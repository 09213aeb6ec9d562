''' <summary>
''' One scan event: barcode, operator, state, timestamp, location and session string.
''' </summary>
Public Class Picagem
    Public Property Barcode As String
    Public Property Operador As String
    Public Property Estado As String
    Public Property Data As Date
    Public Property Localizacao As String
    Public Property SessaoPicagem As String
End Class
