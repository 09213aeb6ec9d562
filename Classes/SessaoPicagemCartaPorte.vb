''' <summary>
''' A CartaPorte in a session, with its SessaoPicagemCaixa list.
''' </summary>
Public Class SessaoPicagemCartaPorte
    Public Property Serie As String
    Public Property Carta_Porte As Integer
    Public Property Caixas As List(Of SessaoPicagemCaixa)
End Class
