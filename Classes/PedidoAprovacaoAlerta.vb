''' <summary>
''' Operator's Aprovado decision on a Byte alert of a Guid CartaPorte.
''' </summary>
Public Class PedidoAprovacaoAlerta
    Public Property CartaPorte As Guid
    Public Property Alerta As Byte
    Public Property OperadorAprovacao As String
    Public Property Aprovado As Boolean
End Class
