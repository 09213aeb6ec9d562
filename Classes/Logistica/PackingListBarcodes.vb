Namespace Logistica
    Public Class PackingListBarcodes
        Public Property PackingList As Object
        Public Property DataEntrada As Object
        Public Property Barcodes As Object
    End Class
End Namespace
