''' <summary>
''' Holds one additional cost and its amounts: a maximum, a minimum (ValorMinino), a general value
''' and a value per kg.
''' </summary>
Public Class clsCustosAdicionais
    Public Property CustoAdicional As String
    Public Property ValorMaximo As Decimal
    Public Property ValorMinino As Decimal
    Public Property ValorGeral As Decimal
    Public Property ValorKg As Decimal
End Class
