Public Class clsContaTerceiros
    Public Property Conta As Object
    Public Property CodigoPostal As Object
    Public Property Pais As Object
    Public Property PaisNome As Object
End Class
