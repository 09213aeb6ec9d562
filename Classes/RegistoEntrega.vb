''' <summary>
''' Date recorded for a CartaPorte given by number and Serie.
''' </summary>
Public Class RegistoEntrega
    Public Property Carta_Porte As Integer
    Public Property Serie As String
    Public Property Data As Date
End Class
