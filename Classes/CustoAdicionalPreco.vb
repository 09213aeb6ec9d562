Public Class CustoAdicionalPreco
    Public Property Servico As String
End Class
