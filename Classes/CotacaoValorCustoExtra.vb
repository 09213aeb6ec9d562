Public Class CotacaoValorCustoExtra
    Public Property Servico As Object
End Class
