Public Class clsTiposPagamentoUPS
End Class
