Public Class AuditoriaVolume
    Public Property Operador As Object
    Public Property Barcode As Object
    Public Property Peso As Object
    Public Property Comprimento As Object
    Public Property Largura As Object
    Public Property Altura As Object
End Class
