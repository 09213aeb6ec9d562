Public Class AtribuirRecolhaEstafeta
    Public Property Recolha As Object
    Public Property Estafeta As Object
    Public Property Rota As Object
    Public Property PorDefeito As Object
    Public Property Lido As Object
    Public Property Operador As Object
End Class
