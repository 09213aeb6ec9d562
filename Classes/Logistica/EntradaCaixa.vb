Namespace Logistica
    ''' <summary>
    ''' One box entry: its barcode and its Localizador string.
    ''' </summary>
    Public Class EntradaCaixa
        Public Property Barcode As String
        Public Property Localizador As String
    End Class
End Namespace
