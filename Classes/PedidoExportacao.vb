''' <summary>
''' Export batch with a Long key, model, name, operator and error text; CartasPorte is created as an
''' empty list on construction.
''' </summary>
Public Class PedidoExportacao
    Public Property PedidoExportacao As Long
    Public Property CartasPorte As New List(Of clsCartas_Porte)
    Public Property ErrosExportacao As String
    Public Property Modelo As String
    Public Property Nome As String
    Public Property Operador As String
End Class
