Public Class PesquisaCartasPorte
    Public Property Paginacao As Object
End Class
