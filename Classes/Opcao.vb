''' <summary>
''' Lookup pair of an Opcao code and its description.
''' </summary>
Public Class Opcao
    Public Property Opcao As String
    Public Property Descricao As String
End Class
