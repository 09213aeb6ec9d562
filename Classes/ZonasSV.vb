Public Class ZonasSV
    Public Property CodigoPostal As Object
    Public Property Pais As Object
    Public Property CodigoDelegacao As Object
    Public Property CodigoPostalDelegacao As Object
    Public Property CodigoZona As Object
    Public Property NomeDelegacao As Object
    Public Property CidadeDelegacao As Object
    Public Property ZonaReparto As Object
End Class
