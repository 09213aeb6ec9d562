''' <summary>
''' Error text reported against one box barcode.
''' </summary>
Public Class EntradaCaixaErro
    Public Property Barcode As String
    Public Property Erro As String
End Class
