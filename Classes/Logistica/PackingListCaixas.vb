Namespace Logistica
    ''' <summary>
    ''' Packing list with box counts per Localizador through clsLocalizadorNCaixas.
    ''' </summary>
    Public Class PackingListCaixas
        Public Property PackingList As String
        Public Property Localizadores As List(Of clsLocalizadorNCaixas)
    End Class
End Namespace
