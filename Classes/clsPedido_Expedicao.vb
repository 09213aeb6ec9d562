Public Class clsPedido_Expedicao
    Public Property Morada As Object
    Public Property Pedido_Expedicao As Object
    Public Property Cliente As Object
    Public Property Cliente_Final As Object
    Public Property Referencia As Object
    Public Property SemExpedicao As Object
    Public Property Numero As Object
    Public Property LocalizadorNCaixas As Object
    Public Property ValorCobranca As Object
    Public Property CobrancaDinheiro As Object
    Public Property Observacoes As Object
    Public Property Operador As Object
End Class
