''' <summary>
''' Lists shipping-request states. With no explicit values, Registado is 0, SemExpedicao 1 and
''' Expedida 2, so reordering the members changes their numbers.
''' </summary>
Public Enum enumPedidoExpedicaoEstado
    Registado
    SemExpedicao
    Expedida
End Enum
