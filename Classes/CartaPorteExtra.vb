''' <summary>
''' One extra on a Guid CartaPorte; the three Decimal? amounts may be Nothing, so check HasValue
''' before arithmetic.
''' </summary>
Public Class CartaPorteExtra
    Public Property CartaPorte As Guid
    Public Property Extra As String
    Public Property Descricao As String
    Public Property Valor As Decimal?
    Public Property ValorFornecedor As Decimal?
    Public Property TaxaCombustivel As Decimal?
End Class
