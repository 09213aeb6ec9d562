Public Class CTTExpressoCentroDistribuicao
    Public Property Morada As Object
End Class
