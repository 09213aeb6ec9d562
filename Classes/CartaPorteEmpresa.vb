''' <summary>
''' Ties a Guid CartaPorte to an Empresa, service and external number, with a Boolean Recolha flag.
''' </summary>
Public Class CartaPorteEmpresa
    Public Property CartaPorte As Guid
    Public Property Empresa As String
    Public Property Servico As String
    Public Property NumeroExterno As String
    Public Property Recolha As Boolean
End Class
