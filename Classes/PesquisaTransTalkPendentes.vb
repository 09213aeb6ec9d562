Public Class PesquisaTransTalkPendentes
    Public Property Dia As Object
    Public Property Estado As Object
    Public Property Tipo As Object
End Class
