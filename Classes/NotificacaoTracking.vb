''' <summary>
''' Guid-keyed record pointing to a CartaPorte string.
''' </summary>
Public Class NotificacaoTracking
    Public Property ID As Guid
    Public Property CartaPorte As String
End Class
