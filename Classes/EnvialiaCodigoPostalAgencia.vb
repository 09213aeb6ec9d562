''' <summary>
''' Maps a postal code to an Agencia code string.
''' </summary>
Public Class EnvialiaCodigoPostalAgencia
    Public Property Codigo_Postal As String
    Public Property Agencia As String
End Class
