Public Class TrackingCartaPorte
    Public Property Estados As List(Of clsCP_Estados)
End Class
