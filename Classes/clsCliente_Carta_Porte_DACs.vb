''' <summary>
''' Groups waybills under one client; the list starts empty rather than Nothing.
''' </summary>
Public Class clsCliente_Carta_Porte_DACs
    Public Property Username As String
    Public Property Nome As String
    Public Property Cartas_Porte As New List(Of clsCarta_Porte_DACs)
End Class
