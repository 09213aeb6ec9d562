Public Class ServicoCustoAdicional
End Class
