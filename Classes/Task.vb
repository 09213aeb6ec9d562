Public Class Task
    Public Property Id As Object
    Public Property Erro As Object
End Class
