Public Class TalkSchedule
End Class
