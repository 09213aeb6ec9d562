''' <summary>
''' Holds a delivery address with contacts, phones and email. Morada is a nullable Guid, so an
''' address can be held with no identifier. Estado is a free string beside Pais.
''' </summary>
Public Class clsMorada
    Public Property Morada As Guid?
    Public Property Nome As String
    Public Property Contacto As String
    Public Property Telefone As String
    Public Property Telemovel As String
    Public Property Morada1 As String
    Public Property Morada2 As String
    Public Property CodigoPostal As String
    Public Property Cidade As String
    Public Property Pais As String
    Public Property Estado As String
    Public Property Email As String
End Class
