''' <summary>
''' One Short package number scanned in a session for a CartaPorte.
''' </summary>
Public Class SessaoPicagemCaixa
    Public Property Sessao As String
    Public Property Serie As String
    Public Property Carta_Porte As Integer
    Public Property Pacote As Short
End Class
