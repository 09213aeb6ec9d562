''' <summary>
''' Maps a country and postal code to a delegation's code, postal code, name and city, plus zone
''' codes; same shape as ZonasSV.
''' </summary>
Public Class ZonasOntime
    Public Property CodigoPostal As String
    Public Property Pais As String
    Public Property CodigoDelegacao As String
    Public Property CodigoPostalDelegacao As String
    Public Property CodigoZona As String
    Public Property NomeDelegacao As String
    Public Property CidadeDelegacao As String
    Public Property ZonaReparto As String
End Class
