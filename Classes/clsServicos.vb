''' <summary>
''' Describes one transport service and its limits. The nullable Decimal limits (weight, sizes,
''' volumetrics) and nullable counts are Nothing when no value is set. PerimetroMAX and Perimetro
''' are plain Decimals, and the perimeter formula is an enum value. Boolean flags mark availability,
''' scheduling, insurance and cash-on-delivery support. Package, zone, extra-cost and volume-type
''' lists have no initializer, so they stay Nothing until assigned.
''' </summary>
Public Class clsServicos
    Public Property Nome As String
    Public Property Descricao As String
    Public Property Tipo As String
    Public Property Conversao As Decimal?
    Public Property Taxa_Combustivel As Decimal?
    Public Property Peso_Max As Decimal?
    Public Property Largura_MAX As Decimal?
    Public Property Altura_MAX As Decimal?
    Public Property Comprimento_MAX As Decimal?
    Public Property Empresa As String
    Public Property Empresa_Servico As String
    Public Property Recolha_Entrega As Boolean?
    Public Property N_Volumes_MAX As Integer?
    Public Property Volumetria_MAX As Decimal?
    Public Property Peso_Max_CP As Decimal?
    Public Property Volumetria_Max_CP As Decimal?
    Public Property Entrega_Sabado As Boolean
    Public Property ModoFaturacao As Integer
    Public Property AgendamentoEntrega As Boolean
    Public Property Ativo As Boolean
    Public Property DAC As Boolean
    Public Property AgendamentoRecolha As Boolean
    Public Property ForcaMedidas As Boolean
    Public Property Seguro As Boolean
    Public Property ServicoTaxa As String
    Public Property PerimetroMAX As Decimal
    Public Property PerimetroFormulaCalculo As PerimetroFormulasCalculo
    Public Property Perimetro As Decimal
    Public Property Servico As String
    Public Property Cobranca As Boolean
    Public Property TiposVolumesDisponiveis As List(Of clsTipos_Pacote)
    Public Property Pacotes As List(Of ServicoPacotesPesos)
    Public Property Zonas As List(Of ServicoZona)
    Public Property CustosAdicionais As List(Of ServicoCustoAdicional)
    Public Property TipoVolumesExtras As List(Of ServicoTipoVolumeExtra)
    Public Property Novo As Boolean
End Class
