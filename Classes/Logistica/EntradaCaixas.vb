Namespace Logistica
    Public Class EntradaCaixas
        Public Property Cliente As Object
        Public Property PackingList As Object
    End Class
End Namespace
