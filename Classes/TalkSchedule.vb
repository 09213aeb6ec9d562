''' <summary>
''' Guid identifier paired with a Tipo string.
''' </summary>
Public Class TalkSchedule
    Public Property ID As Guid
    Public Property Tipo As String
End Class
