''' <summary>
''' Matricula, Filial, Operacional flag and a description.
''' </summary>
Public Class Viatura
    Public Property Matricula As String
    Public Property Filial As String
    Public Property Operacional As Boolean
    Public Property Descricao As String
End Class
