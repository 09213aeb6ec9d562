Public Class CartaPorteExtra
    Public Property CartaPorte As Object
    Public Property Extra As Object
    Public Property Descricao As Object
    Public Property Valor As Object
    Public Property ValorFornecedor As Object
    Public Property TaxaCombustivel As Object
End Class
