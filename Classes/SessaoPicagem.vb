Public Class SessaoPicagem
    Public Property Erros As Object
    Public Property CartasPorte As Object
    Public Property Operador As Object
    Public Property Empresa As Object
    Public Property Sessao As Object
End Class
