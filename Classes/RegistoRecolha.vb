''' <summary>
''' Fields recorded on a Recolha Guid, matching Recolha's members of the same names; NCaixasMarcadas
''' is optional.
''' </summary>
Public Class RegistoRecolha
    Public Property Recolha As Guid
    Public Property ServicoMarcado As String
    Public Property CartaPorteExt As String
    Public Property RecolhaExt As String
    Public Property Operador As String
    Public Property NCaixasMarcadas As Integer?
End Class
