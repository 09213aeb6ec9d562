''' <summary>
''' Barcode and error text; same shape as ErroPicagem.
''' </summary>
Public Class PicagemInvalida
    Public Property BarCode As String
    Public Property Erro As String
End Class
