''' <summary>
''' Locality name for a country and postal code pair.
''' </summary>
Public Class Localidade
    Public Property Pais As String
    Public Property Codigo_Postal As String
    Public Property Localidade As String
End Class
