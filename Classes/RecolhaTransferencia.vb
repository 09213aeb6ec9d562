''' <summary>
''' Moves a Recolha Guid from an origin Estafeta to a destination Estafeta.
''' </summary>
Public Class RecolhaTransferencia
    Public Property Recolha As Guid
    Public Property EstafetaOrigem As String
    Public Property EstafetaDestino As String
End Class
