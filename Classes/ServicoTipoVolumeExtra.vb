''' <summary>
''' Extra volume type priced for a service, naming its base type, display name and a Novo flag.
''' </summary>
Public Class ServicoTipoVolumeExtra
    Public Property Servico As String
    Public Property TipoVolume As String
    Public Property TipoVolumeNome As String
    Public Property TipoVolumeBase As String
    Public Property Valor As Decimal
    Public Property Novo As Boolean
End Class
