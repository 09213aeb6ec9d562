''' <summary>
''' Links a Guid CartaPorte to a Byte alert code, an operator and observations.
''' </summary>
Public Class CartaPorteAlertaFaturacao
    Public Property CartaPorte As Guid
    Public Property Alerta As Byte
    Public Property Operador As String
    Public Property Observacoes As String
End Class
