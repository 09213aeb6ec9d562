Namespace Logistica
    ''' <summary>
    ''' Packing list identifier paired with a single date.
    ''' </summary>
    Public Class PackingListCaixa
        Public Property PackingList As String
        Public Property Data As Date
    End Class
End Namespace
