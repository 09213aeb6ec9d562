''' <summary>
''' Names a CartaPorte by Serie and Integer number, with client and date.
''' </summary>
Public Class CartaPorteHistorico
    Public Property Serie As String
    Public Property Carta_Porte As Integer
    Public Property Cliente As String
    Public Property Data As Date
End Class
