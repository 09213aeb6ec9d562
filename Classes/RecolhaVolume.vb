''' <summary>
''' One volume type of a Recolha Guid, with its description.
''' </summary>
Public Class RecolhaVolume
    Public Property Recolha As Guid
    Public Property TipoVolume As String
    Public Property Descricao As String
End Class
