Public Class ServicoTipoVolumeExtra
    Public Property Servico As Object
    Public Property Novo As Object
    Public Property TipoVolume As Object
    Public Property TipoVolumeBase As Object
    Public Property Valor As Object
    Public Property TipoVolumeNome As Object
End Class
