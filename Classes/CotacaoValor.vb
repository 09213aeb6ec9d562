Public Class CotacaoValor
    Public Property Extras As Object
    Public Property Servico As Object
    Public Property Volumes As Object
End Class
