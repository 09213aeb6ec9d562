''' <summary>
''' Guid and error text; importing System.Threading.Tasks makes this name ambiguous.
''' </summary>
Public Class Task
    Public Property Id As Guid
    Public Property Erro As String
End Class
