''' <summary>
''' Lookup pair of a Funcao code and its description.
''' </summary>
Public Class ContactoFuncao
    Public Property Funcao As String
    Public Property Descricao As String
End Class
