''' <summary>
''' Integer ModoFaturacao code with its description.
''' </summary>
Public Class ModoFaturacao
    Public Property ModoFaturacao As Integer
    Public Property Descricao As String
End Class
