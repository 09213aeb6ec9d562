''' <summary>
''' Versioned text with its date, all stored as simple fields.
''' </summary>
Public Class Termo
    Public Property Versao As String
    Public Property Texto As String
    Public Property Data As Date
End Class
