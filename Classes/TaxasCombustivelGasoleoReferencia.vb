''' <summary>
''' Rates per service for a date, plus a Decimal reference value.
''' </summary>
Public Class TaxasCombustivelGasoleoReferencia
    Public Property Data As Date
    Public Property Taxas As List(Of TaxaCombustivel)
    Public Property ValorGasoleoReferencia As Decimal
End Class
