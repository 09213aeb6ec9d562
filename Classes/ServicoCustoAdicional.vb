''' <summary>
''' Additional cost code with its description and Decimal value.
''' </summary>
Public Class ServicoCustoAdicional
    Public Property CustoAdicional As String
    Public Property Descricao As String
    Public Property Valor As Decimal
End Class
