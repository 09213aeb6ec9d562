Public Class TaxasCombustivelGasoleoReferencia
    Public Property Data As Object
    Public Property Taxas As Object
    Public Property ValorGasoleoReferencia As Object
End Class
