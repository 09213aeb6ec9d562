''' <summary>
''' Terms version and text with a string Confirmado and acceptance date.
''' </summary>
Public Class UtilizadorTermoEAlerta
    Public Property Versao As String
    Public Property Texto As String
    Public Property Confirmado As String
    Public Property DataAceitacao As Date
End Class
