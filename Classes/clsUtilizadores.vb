''' <summary>
''' Holds one user or client account in a single object. It covers login and contact data, the
''' address, and notification, scheduling and billing flags. It also holds carrier-specific account
''' and agency codes, nullable discount values, logistics templates and permissions. Cargo is a
''' single string, while Cargos is a list. None of the List properties has an initializer, so
''' Servicos, ContasTerceiros, Cargos and the rest stay Nothing until assigned. Code such as the
''' example's ContasTerceiros(0) needs them filled. The nullable dates mean no value when Nothing.
''' </summary>
Public Class clsUtilizadores
    Public Property UPS_Pass As String
    Public Property Filial As String
    Public Property EmailsValidacaoPackingList As String
    Public Property AgenciaEnvialia As String
    Public Property AgenciaTipsa As String
    Public Property AgenciaSV As String
    Public Property ExportacaoAutomatica As Boolean
    Public Property ContaSuspensa As Boolean
    Public Property ContaTerceiros As String
    Public Property PagamentoPortes As Integer
    Public Property PagamentoDespesasAlfandegarias As Integer
    Public Property Username As String
    Public Property Nome As String
    Public Property Contacto As String
    Public Property PagamentoDespesasAlfandegariasConta As String
    Public Property Telefone As String
    Public Property Morada As String
    Public Property Pais As String
    Public Property Codigo_Postal As String
    Public Property Localidade As String
    Public Property Email As String
    Public Property Particular As Boolean
    Public Property NotificacaoSMS As Boolean
    Public Property NotificacaoEmail As Boolean
    Public Property NotificacaoTelefone As Boolean
    Public Property EtiquetaImpressao As Boolean
    Public Property AtualizarDados As Boolean
    Public Property AgendamentoEntrega As Boolean
    Public Property CTTExpressoCentro As String
    Public Property FaturacaoConsolidada As Boolean
    Public Property RotaRecolha As String
    Public Property RotaEntrega As String
    Public Property DataEntrega As Date?
    Public Property RecolhaFema As Boolean
    Public Property AgendamentoRecolha As Boolean
    Public Property HoraLimiteRecolha As Date?
    Public Property PagamentoAto As Boolean
    Public Property DeFerias As Boolean
    Public Property Cotacao As Boolean
    Public Property Password As String
    Public Property Cargo As String
    Public Property Desconto_Taxa_Combustivel As Decimal?
    Public Property Desconto_Contra_Reembolso_Nacional As Decimal?
    Public Property Desconto_Contra_Reembolso_Internacional As Decimal?
    Public Property Desconto_Seguro_Nacional As Decimal?
    Public Property Desconto_Seguro_Internacional As Decimal?
    Public Property NIF As String
    Public Property Conta_Faturacao As String
    Public Property UPS_Conta As String
    Public Property UPS_User As String
    Public Property SeguroNacionalData As Date?
    Public Property SeguroInternacionalData As Date?
    Public Property Servicos As List(Of clsClienteServico)
    Public Property EmailQuantumView As List(Of clsEmailQuantumView)
    Public Property ContasTerceiros As List(Of clsContaTerceiros)
    Public Property Notas As String
    Public Property Contactos As List(Of UtilizadorContacto)
    Public Property Opcoes As List(Of UtilizadorOpcao)
    Public Property Entidade As Guid?
    Public Property GoExpressConta As String
    Public Property RedurConta As String
    Public Property CTTExpressoConta As String
    Public Property ModeloEntradaCaixas As String
    Public Property DiasRecolha As List(Of UtilizadorDiaRecolha)
    Public Property EnvioDACsEmails As String
    Public Property MotivoSuspensao As String
    Public Property EntregaRecolhaMorada As Boolean
    Public Property Visitado As Boolean
    Public Property DataVisita As Date?
    Public Property ComercialVisita As String
    Public Property GravacaoAutomaticaMoradas As Boolean
    Public Property CodigoClienteEnvialia As String
    Public Property CodigoClienteTipsa As String
    Public Property ConverterInterno As Boolean
    Public Property ConverterNacional As Boolean
    Public Property ConverterEspanha As Boolean
    Public Property BloquearAlteracaoServico As Boolean
    Public Property LogisticaModeloEmailValidacaoPackingList As String
    Public Property LogisticaModeloExportacaoStock As String
    Public Property LogisticaModeloCriacaoPedidoExpedicao As String
    Public Property LogisticaMetodoCriacaoPedidoExpedicao As String
    Public Property LogisticaCriarPedidoExpedicaoCarregaMoradasEntradaCaixas As Boolean
    Public Property LogisticaCriarPedidoExpedicaoSemExpedicao As Boolean
    Public Property LogisticaCriarPedidoExpedicaoCodigoNomeCliente As Boolean
    Public Property LogisticaCriarPedidoExpedicaoEncomendaCodigoCliente As Boolean
    Public Property LogisticaCriarPedidoExpedicaoEncomendaComCOD As Boolean
    Public Property EmailsNotificacaoCOD As String
    Public Property Permissoes As List(Of PermissaoSistema)
    Public Property FilialExterna As Boolean
    Public Property Cargos As List(Of String)
    Public Property TermosEAlertas As List(Of UtilizadorTermoEAlerta)
End Class
