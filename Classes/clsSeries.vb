''' <summary>
''' Holds a document series with its description and a default flag.
''' </summary>
Public Class clsSeries
    Public Property Serie As String
    Public Property Descricao As String
    Public Property Por_Defeito As Boolean
End Class
