''' <summary>
''' Holds a UPS payment type code and its description.
''' </summary>
Public Class clsTiposPagamentoUPS
    Public Property Codigo As String
    Public Property Descricao As String
End Class
