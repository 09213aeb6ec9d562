Namespace Logistica
    Public Class EntradaCaixas
        Public Property Cliente As String
        Public Property PackingList As String
    End Class
End Namespace
