''' <summary>
''' Typed error message recorded against a session string.
''' </summary>
Public Class SessaoPicagemErro
    Public Property Sessao As String
    Public Property Tipo As String
    Public Property Erro As String
End Class
