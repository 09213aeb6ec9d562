Public Class Abastecimento
    Public Property Viatura As Object
    Public Property Operador As Object
    Public Property Data As Object
    Public Property KMs As Object
    Public Property Valor As Object
    Public Property Litros As Object
    Public Property ValorAdBlue As Object
    Public Property LitrosAdBlue As Object
    Public Property Posto As Object
End Class
