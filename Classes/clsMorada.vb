Public Class clsMorada
    Public Property Morada As Object
    Public Property Nome As Object
    Public Property Contacto As Object
    Public Property Telefone As Object
    Public Property Telemovel As Object
    Public Property Morada1 As Object
    Public Property Morada2 As Object
    Public Property CodigoPostal As Object
    Public Property Cidade As Object
    Public Property Pais As Object
    Public Property Estado As Object
    Public Property Email As Object
End Class
