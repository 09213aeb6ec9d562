''' <summary>
''' Long-keyed record of a client's Estado value.
''' </summary>
Public Class NotificacaoEstado
    Public Property ID As Long
    Public Property Cliente As String
    Public Property Estado As String
End Class
