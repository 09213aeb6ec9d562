Public Class PedidoCartaPorte
    Public Property MoradaDestinatario As Object
    Public Property MoradaRemetente As Object
    Public Property ID As Object
    Public Property ErroExportacao As Object
    Public Property Cliente As Object
    Public Property CartaPorte As Object
    Public Property Referencia As Object
    Public Property Servico As Object
    Public Property COD As Object
    Public Property DAC As Object
    Public Property Observacoes As Object
    Public Property TipoPacote As Object
    Public Property DescricaoVolumes As Object
    Public Property NCaixas As Object
    Public Property PesoTotal As Object
    Public Property Comprimento As Object
    Public Property Largura As Object
    Public Property Altura As Object
End Class
