Public Class CotacaoValorVolumes
    Public Property Servico As String
End Class
