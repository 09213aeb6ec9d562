''' <summary>
''' Vehicle kilometre reading by an operator on a date, with an Inicio flag.
''' </summary>
Public Class RegistoUsoViatura
    Public Property Viatura As String
    Public Property Operador As String
    Public Property Data As Date
    Public Property KMs As Integer
    Public Property Inicio As Boolean
End Class
