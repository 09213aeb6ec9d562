''' <summary>
''' Groups waybills under a service; the list starts empty, never Nothing.
''' </summary>
Public Class clsServico_Cartas_Porte
    Public Property Servico As String
    Public Property Cartas_Porte As New List(Of clsSCartas_Porte)
    Public Property Incidencia As Boolean
End Class
