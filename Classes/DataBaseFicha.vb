''' <summary>
''' Flat contact card: Integer ID, name, two address lines, postal code, locality, country, phone,
''' fax, email and web, a contact with own phone and email, tax number, notes, market, services,
''' tables and four zone notes; ECliente and EFornecedor are independent Booleans, so both may be
''' True.
''' </summary>
Public Class DataBaseFicha
    Public Property ID As Integer
    Public Property Nome As String
    Public Property Morada2 As String
    Public Property ECliente As Boolean
    Public Property Contacto As String
    Public Property CodigoPostal As String
    Public Property Telefone As String
    Public Property EFornecedor As Boolean
    Public Property Notas As String
    Public Property WEB As String
    Public Property Morada1 As String
    Public Property TelefoneContacto As String
    Public Property Localidade As String
    Public Property EmailContacto As String
    Public Property Pais As String
    Public Property Fax As String
    Public Property Email As String
    Public Property Mercado As String
    Public Property Servicos As String
    Public Property Tabelas As String
    Public Property NIF As String
    Public Property Numero As String
    Public Property ZonaNota1 As String
    Public Property ZonaNota2 As String
    Public Property ZonaCentro As String
    Public Property ZonaOutros As String
    ''' <summary>
    ''' Not created here, so it is Nothing until a list is assigned.
    ''' </summary>
    Public Property Links As List(Of String)
End Class
