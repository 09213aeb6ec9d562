Public Class CustoAdicionalPreco
    Public Property Servico As Object
End Class
