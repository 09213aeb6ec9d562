Public Class Reclamacao
    Public Property Numero As Object
    Public Property Novo As Object
    Public Property Id As Object
    Public Property ObservacoesFecho As Object
    Public Property Operador As Object
End Class
