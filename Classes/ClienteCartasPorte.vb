Public Class ClienteCartasPorte
    Public Property Codigo_Postal As Object
    Public Property Localidade As Object
    Public Property Pais As Object
    Public Property Telefone As Object
    Public Property Email As Object
    Public Property Contacto As Object
    Public Property Filial As Object
    Public Property CartasPorte As Object
    Public Property Nome As Object
    Public Property Username As Object
    Public Property Morada As Object
End Class
