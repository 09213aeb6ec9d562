''' <summary>
''' Pairs a client string with a piece of alert text.
''' </summary>
Public Class Alerta
    Public Property Cliente As String
    Public Property Texto As String
End Class
