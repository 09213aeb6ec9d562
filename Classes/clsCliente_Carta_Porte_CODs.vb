Public Class clsCliente_Carta_Porte_CODs
    Public Property Cartas_Porte As Object
    Public Property Username As Object
    Public Property Nome As Object
End Class
