''' <summary>
''' One Estado entry of a CartaPorte by number and Serie, with platform, timestamp, operator and
''' observations.
''' </summary>
Public Class clsCP_Estados
    Public Property Carta_Porte As Integer
    Public Property Serie As String
    Public Property Estado As String
    Public Property Plataforma As String
    Public Property Data As Date
    Public Property Operador As String
    Public Property Observacoes As String
End Class
