''' <summary>
''' One Recolha: delivery and pickup addresses, volume list and ObjectoEstado history, Guid ID,
''' booked service, external identifiers, operator, optional Integer booked box count and a Novo
''' flag.
''' </summary>
Public Class Recolha
    Public Property MoradaEntrega As clsMorada
    Public Property MoradaRecolha As clsMorada
    Public Property Volumes As List(Of RecolhaVolume)
    Public Property Estados As List(Of ObjectoEstado)
    Public Property ID As Guid
    Public Property ServicoMarcado As String
    Public Property CartaPorteExt As String
    Public Property RecolhaExt As String
    Public Property Operador As String
    Public Property NCaixasMarcadas As Integer?
    Public Property Recolha As String
    Public Property Novo As Boolean
End Class
