Public Class TrackingCartaPorte
    Public Property Estados As Object
End Class
