''' <summary>
''' Pairs a date with its descriptive text.
''' </summary>
Public Class Feriado
    Public Property Data As Date
    Public Property Descricao As String
End Class
