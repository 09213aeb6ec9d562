Public Class SessaoPicagemCaixa
    Public Property Sessao As Object
    Public Property Serie As Object
    Public Property Carta_Porte As Object
    Public Property Pacote As Object
End Class
