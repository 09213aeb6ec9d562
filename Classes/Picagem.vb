Public Class Picagem
    Public Property Barcode As Object
    Public Property Operador As Object
    Public Property Estado As Object
    Public Property Data As Object
    Public Property Localizacao As Object
    Public Property SessaoPicagem As Object
End Class
