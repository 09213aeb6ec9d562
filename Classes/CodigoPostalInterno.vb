''' <summary>
''' Maps a country and postal code pair to a Rota string.
''' </summary>
Public Class CodigoPostalInterno
    Public Property Pais As String
    Public Property Codigo_Postal As String
    Public Property Rota As String
End Class
