''' <summary>
''' Records an operator's Decimal weight and three Decimal dimensions for one barcode.
''' </summary>
Public Class AuditoriaVolume
    Public Property Operador As String
    Public Property Barcode As String
    Public Property Peso As Decimal
    Public Property Comprimento As Decimal
    Public Property Largura As Decimal
    Public Property Altura As Decimal
End Class
