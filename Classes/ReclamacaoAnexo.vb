Public Class ReclamacaoAnexo
    Public Property Anexo As Object
    Public Property Operador As Object
    Public Property Reclamacao As Object
    Public Property Nome As Object
    Public Property Caminho As Object
End Class
