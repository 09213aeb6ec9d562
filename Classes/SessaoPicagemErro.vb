Public Class SessaoPicagemErro
    Public Property Sessao As Object
    Public Property Tipo As Object
    Public Property Erro As Object
End Class
