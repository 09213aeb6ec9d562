Public Class EntidadeAnexo
    Public Property Anexo As Object
    Public Property Entidade As Object
    Public Property Tipo As Object
    Public Property Nome As Object
    Public Property Caminho As Object
End Class
