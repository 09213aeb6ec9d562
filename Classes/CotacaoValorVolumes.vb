Public Class CotacaoValorVolumes
    Public Property Servico As Object
End Class
