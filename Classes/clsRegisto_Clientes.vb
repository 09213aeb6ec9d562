Public Class clsRegisto_Clientes
    Public Property ID As Object
    Public Property Nome As Object
    Public Property Morada As Object
    Public Property CodigoPostal As Object
    Public Property Localidade As Object
    Public Property Pais As Object
    Public Property Telefone As Object
    Public Property email As Object
    Public Property Contacto As Object
    Public Property Data As Object
    Public Property NIF As Object
    Public Property Particular As Object
End Class
