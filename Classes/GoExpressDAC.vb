''' <summary>
''' Identifies a CartaPorte by Guid, Serie and Integer number.
''' </summary>
Public Class GoExpressDAC
    Public Property ID As Guid
    Public Property Serie As String
    Public Property Carta_Porte As Integer
End Class
