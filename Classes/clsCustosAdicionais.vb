Public Class clsCustosAdicionais
    Public Property CustoAdicional As Object
    Public Property ValorMaximo As Object
    Public Property ValorMinino As Object
    Public Property ValorGeral As Object
    Public Property ValorKg As Object
End Class
