Public Class clsCodigos_Postais
    Public Property Pais As Object
    Public Property Codigo_Postal As Object
    Public Property Localidade As Object
End Class
