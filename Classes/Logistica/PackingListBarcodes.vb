Namespace Logistica
    ''' <summary>
    ''' Packing list with its entry date and plain barcode strings.
    ''' </summary>
    Public Class PackingListBarcodes
        Public Property PackingList As String
        Public Property DataEntrada As Date
        Public Property Barcodes As List(Of String)
    End Class
End Namespace
