''' <summary>
''' Filter by day, optional Integer Estado and a type string.
''' </summary>
Public Class PesquisaTransTalkPendentes
    Public Property Dia As Date
    Public Property Estado As Integer?
    Public Property Tipo As String
End Class
