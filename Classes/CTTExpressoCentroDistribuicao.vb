''' <summary>
''' Wraps a single clsMorada address and carries nothing else.
''' </summary>
Public Class CTTExpressoCentroDistribuicao
    Public Property Morada As clsMorada
End Class
