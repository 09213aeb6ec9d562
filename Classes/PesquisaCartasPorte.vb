Public Class PesquisaCartasPorte
    Public Property Paginacao As New Paginacao
End Class

Public Class Paginacao
    Public Property TotalItems As Integer
    Public Property PageNumber As Integer
End Class
