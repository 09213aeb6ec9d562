Public Class clsEmpresas
    Public Property Empresa As Object
    Public Property Nome As Object
    Public Property Ativo As Object
End Class
