''' <summary>
''' Quote result for one service: a Decimal base value with extra-cost and volume-type breakdown
''' lists.
''' </summary>
Public Class CotacaoValor
    Public Property Servico As String
    Public Property Valor As Decimal
    Public Property Extras As List(Of CotacaoValorCustoExtra)
    Public Property Volumes As List(Of CotacaoValorVolumes)
End Class
