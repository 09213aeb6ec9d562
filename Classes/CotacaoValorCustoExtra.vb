Public Class CotacaoValorCustoExtra
    Public Property Servico As String
End Class
