''' <summary>
''' Holds one saved address for a client, with two address lines, contact and email. Pais sits
''' beside PaisNome, and USA_Estado beside EstadoNome, so a code field and its name field can both
''' be filled.
''' </summary>
Public Class clsEnderecos
    Public Property ID_Endereco As String
    Public Property Codigo As String
    Public Property Nome As String
    Public Property Contacto As String
    Public Property Telefone As String
    Public Property Morada1 As String
    Public Property Morada2 As String
    Public Property CodigoPostal As String
    Public Property Cidade As String
    Public Property Pais As String
    Public Property Email As String
    Public Property USA_Estado As String
    Public Property Cliente As String
    Public Property PaisNome As String
    Public Property EstadoNome As String
End Class
