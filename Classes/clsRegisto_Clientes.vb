''' <summary>
''' Holds a client registration: name, address, contacts, tax number, a date, and a Particular flag.
''' The email property is lowercase, unlike the others.
''' </summary>
Public Class clsRegisto_Clientes
    Public Property ID As String
    Public Property Nome As String
    Public Property Morada As String
    Public Property CodigoPostal As String
    Public Property Localidade As String
    Public Property Pais As String
    Public Property Telefone As String
    Public Property email As String
    Public Property Contacto As String
    Public Property Data As Date
    Public Property NIF As String
    Public Property Particular As Boolean
End Class
