Namespace Logistica
    ''' <summary>
    ''' Batch of EntradaCaixa rows for one client and packing list; Caixas starts as Nothing.
    ''' </summary>
    Public Class EntradaCaixas
        Public Property Cliente As String
        Public Property PackingList As String
        Public Property Caixas As List(Of EntradaCaixa)
    End Class
End Namespace
