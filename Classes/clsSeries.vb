Public Class clsSeries
    Public Property Serie As Object
    Public Property Descricao As Object
    Public Property Por_Defeito As Object
End Class
