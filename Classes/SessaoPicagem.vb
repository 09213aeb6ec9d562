''' <summary>
''' Session by operator and Empresa, holding its CartasPorte and error lists, both Nothing until
''' assigned.
''' </summary>
Public Class SessaoPicagem
    Public Property Erros As List(Of SessaoPicagemErro)
    Public Property CartasPorte As List(Of SessaoPicagemCartaPorte)
    Public Property Operador As String
    Public Property Empresa As String
    Public Property Sessao As String
End Class
