''' <summary>
''' Request data for one CartaPorte: recipient and sender clsMorada, Integer ID, export error text,
''' client, reference, service, Decimal COD, DAC, observations, package type and description,
''' Integer box count, Decimal total weight and three Decimal dimensions.
''' </summary>
Public Class PedidoCartaPorte
    Public Property MoradaDestinatario As clsMorada
    Public Property MoradaRemetente As clsMorada
    Public Property ID As Integer
    Public Property ErroExportacao As String
    Public Property Cliente As String
    Public Property CartaPorte As String
    Public Property Referencia As String
    Public Property Servico As String
    Public Property COD As Decimal
    Public Property DAC As String
    Public Property Observacoes As String
    Public Property TipoPacote As String
    Public Property DescricaoVolumes As String
    Public Property NCaixas As Integer
    Public Property PesoTotal As Decimal
    Public Property Comprimento As Decimal
    Public Property Largura As Decimal
    Public Property Altura As Decimal
End Class
