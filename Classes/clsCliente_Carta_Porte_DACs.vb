Public Class clsCliente_Carta_Porte_DACs
    Public Property Username As Object
    Public Property Nome As Object
    Public Property Cartas_Porte As Object
End Class
