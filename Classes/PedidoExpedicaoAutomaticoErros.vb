''' <summary>
''' Error text reported for one order reference string.
''' </summary>
Public Class PedidoExpedicaoAutomaticoErros
    Public Property Referencia As String
    Public Property Erro As String
End Class
