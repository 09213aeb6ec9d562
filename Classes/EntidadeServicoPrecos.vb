''' <summary>
''' Same shape as ClienteServicoPrecos but keyed by an Entidade Guid, with optional Volumetria and
''' TaxaCombustivel.
''' </summary>
Public Class EntidadeServicoPrecos
    Public Property Entidade As Guid
    Public Property Servico As String
    Public Property ServicoNome As String
    Public Property Tipos As List(Of TipoZona)
    Public Property CustosAdicionais As List(Of CustoAdicionalPreco)
    Public Property Volumetria As Decimal?
    Public Property TaxaCombustivel As Decimal?
    Public Property TipoVolumesExtras As List(Of ServicoTipoVolumeExtra)
End Class
