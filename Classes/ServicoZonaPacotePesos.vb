''' <summary>
''' Flattened price row joining service, type, zone and package codes with their names, the optional
''' zone and package keys, optional extra price and minimum per volume, and one weight and value
''' pair.
''' </summary>
Public Class ServicoZonaPacotePesos
    Public Property Servico As String
    Public Property ServicoNome As String
    Public Property Tipo As String
    Public Property TipoNome As String
    Public Property Zona As String
    Public Property ZonaNome As String
    Public Property ServicoZona As Long?
    Public Property Pacote As String
    Public Property PacoteNome As String
    Public Property ServicoPacote As Long?
    Public Property PrecoAdicional As Decimal?
    Public Property ValorMinimoVolume As Decimal?
    Public Property Peso As Decimal
    Public Property Valor As Decimal
End Class
