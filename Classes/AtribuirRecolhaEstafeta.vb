''' <summary>
''' Assigns a Guid-keyed Recolha to an Estafeta and Rota, with PorDefeito and Lido flags and the
''' operator.
''' </summary>
Public Class AtribuirRecolhaEstafeta
    Public Property Recolha As Guid
    Public Property Estafeta As String
    Public Property Rota As String
    Public Property PorDefeito As Boolean
    Public Property Lido As Boolean
    Public Property Operador As String
End Class
