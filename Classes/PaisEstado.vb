''' <summary>
''' A named Estado within a Pais, all held as strings.
''' </summary>
Public Class PaisEstado
    Public Property Pais As String
    Public Property Estado As String
    Public Property Nome As String
End Class
