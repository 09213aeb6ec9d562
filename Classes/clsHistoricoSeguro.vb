''' <summary>
''' Records the insured value of one waybill, with cargo type and date.
''' </summary>
Public Class clsHistoricoSeguro
    Public Property TipologiaCarga As String
    Public Property Data As Date
    Public Property Carta_Porte As Integer
    Public Property Serie As String
    Public Property ValorSeguro As Decimal
End Class
