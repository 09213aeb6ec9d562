Public Class Filial
    Public Property Morada As Object
    Public Property Centro As Object
    Public Property Filial As Object
    Public Property Nome As Object
End Class
