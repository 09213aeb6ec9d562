''' <summary>
''' Dated text entry attributed to an operator string.
''' </summary>
Public Class Log
    Public Property Operador As String
    Public Property Data As Date
    Public Property Texto As String
End Class
