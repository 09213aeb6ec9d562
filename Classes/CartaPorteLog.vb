''' <summary>
''' Log entry with its own Guid, naming a CartaPorte by Serie and Integer number, plus operator,
''' date and observations.
''' </summary>
Public Class CartaPorteLog
    Public Property ID As Guid
    Public Property Serie As String
    Public Property Carta_Porte As Integer
    Public Property Operador As String
    Public Property Data As Date
    Public Property Observacoes As String
End Class
