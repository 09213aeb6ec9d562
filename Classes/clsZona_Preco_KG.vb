''' <summary>
''' Holds a per-kg price for a service, zone, client and package, with Preco_E and Preco_R.
''' </summary>
Public Class clsZona_Preco_KG
    Public Property Servico As String
    Public Property Zona As String
    Public Property Cliente As String
    Public Property Pacote As String
    Public Property Preco_E As Decimal
    Public Property Preco_R As Decimal
End Class
