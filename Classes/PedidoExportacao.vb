Public Class PedidoExportacao
    Public Property PedidoExportacao As Object
    Public Property CartasPorte As Object
    Public Property ErrosExportacao As Object
    Public Property Modelo As Object
    Public Property Nome As Object
    Public Property Operador As Object
End Class
