''' <summary>
''' Holds a VAT rule whose code is a single Char, with its text.
''' </summary>
Public Class clsRegras_Iva
    Public Property Codigo As Char
    Public Property Descricao As String
    Public Property IVA As String
End Class
