''' <summary>
''' Prices of one client for one service: zone types, additional costs and extra volume types as
''' lists, with optional Volumetria and TaxaCombustivel; same shape as EntidadeServicoPrecos but
''' keyed by a Cliente string.
''' </summary>
Public Class ClienteServicoPrecos
    Public Property Cliente As String
    Public Property Servico As String
    Public Property ServicoNome As String
    Public Property Tipos As List(Of TipoZona)
    Public Property CustosAdicionais As List(Of CustoAdicionalPreco)
    Public Property Volumetria As Decimal?
    Public Property TaxaCombustivel As Decimal?
    Public Property TipoVolumesExtras As List(Of ServicoTipoVolumeExtra)
End Class
