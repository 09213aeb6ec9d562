''' <summary>
''' Records a courier's delivery of one waybill on a date.
''' </summary>
Public Class clsEntregasEstafeta
    Public Property Estafeta As String
    Public Property Data As Date
    Public Property Carta_Porte As Integer
    Public Property Serie As String
End Class
