Namespace Logistica
    ''' <summary>
    ''' Input for a shipping order: client and final client, reference, clsMorada, a SemExpedicao
    ''' flag, optional Decimal collection amount with a cash flag, notes, operator and boxes per
    ''' Localizador; ValorCobranca Nothing means no amount was set.
    ''' </summary>
    Public Class PedidoExpedicaoAutomatico
        Public Property Cliente As String
        Public Property Cliente_Final As String
        Public Property Referencia As String
        Public Property Morada As clsMorada
        Public Property SemExpedicao As Boolean
        Public Property ValorCobranca As Decimal?
        Public Property CobrancaDinheiro As Boolean
        Public Property Observacoes As String
        Public Property Operador As String
        Public Property LocalizadorNCaixas As List(Of clsLocalizadorNCaixas)
    End Class
End Namespace
