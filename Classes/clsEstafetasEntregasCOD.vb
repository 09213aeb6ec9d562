''' <summary>
''' Records a courier's delivery of one waybill, with its amount.
''' </summary>
Public Class clsEstafetasEntregasCOD
    Public Property Estafeta As String
    Public Property Data As Date
    Public Property Carta_Porte As Integer
    Public Property Serie As String
    Public Property Valor As Decimal
End Class
