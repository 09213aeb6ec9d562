Namespace Logistica
    Public Class PackingListCaixas
        Public Property PackingList As Object
        Public Property Localizadores As Object
    End Class
End Namespace
