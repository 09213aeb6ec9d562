Public Class ErroPicagem
    Public Property BarCode As Object
    Public Property Erro As Object
End Class
