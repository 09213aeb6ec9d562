''' <summary>
''' Holds a price for a service, zone, client and package at a given weight, as Preco_E and Preco_R.
''' </summary>
Public Class clsZonas_Precos
    Public Property Servico As String
    Public Property Zona As String
    Public Property Cliente As String
    Public Property Pacote As String
    Public Property Peso As Decimal
    Public Property Preco_E As Decimal
    Public Property Preco_R As Decimal
End Class
