''' <summary>
''' Barcode with the error text produced for it.
''' </summary>
Public Class ErroPicagem
    Public Property BarCode As String
    Public Property Erro As String
End Class
