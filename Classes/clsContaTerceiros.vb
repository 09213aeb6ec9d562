''' <summary>
''' Holds a third-party account with its postal code and country.
''' </summary>
Public Class clsContaTerceiros
    Public Property Conta As String
    Public Property CodigoPostal As String
    Public Property Pais As String
    Public Property PaisNome As String
End Class
