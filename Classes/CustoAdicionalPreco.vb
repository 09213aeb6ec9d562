''' <summary>
''' Decimal price of one additional cost within a given service.
''' </summary>
Public Class CustoAdicionalPreco
    Public Property Servico As String
    Public Property CustoAdicional As String
    Public Property Valor As Decimal
End Class
