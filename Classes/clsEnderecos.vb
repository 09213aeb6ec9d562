Public Class clsEnderecos
    Public Property ID_Endereco As Object
    Public Property Codigo As Object
    Public Property Nome As Object
    Public Property Contacto As Object
    Public Property Telefone As Object
    Public Property Morada1 As Object
    Public Property Morada2 As Object
    Public Property CodigoPostal As Object
    Public Property Cidade As Object
    Public Property Pais As Object
    Public Property Email As Object
    Public Property USA_Estado As Object
    Public Property Cliente As Object
    Public Property PaisNome As Object
    Public Property EstadoNome As Object
End Class
