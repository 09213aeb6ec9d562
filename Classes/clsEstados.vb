''' <summary>
''' Holds a single state name in Estado.
''' </summary>
Public Class clsEstados
    Public Property Estado As String
End Class
