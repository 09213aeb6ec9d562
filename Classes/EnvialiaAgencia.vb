''' <summary>
''' Agencia code paired with its name string.
''' </summary>
Public Class EnvialiaAgencia
    Public Property Agencia As String
    Public Property Nome As String
End Class
