Public Class RecolhaVolume
    Public Property Recolha As Object
End Class
