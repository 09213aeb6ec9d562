Public Class PedidoAprovacaoAlerta
    Public Property CartaPorte As Object
    Public Property Alerta As Object
    Public Property OperadorAprovacao As Object
    Public Property Aprovado As Object
End Class
