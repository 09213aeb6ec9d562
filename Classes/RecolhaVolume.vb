Public Class RecolhaVolume
    Public Property Recolha As Guid
End Class
