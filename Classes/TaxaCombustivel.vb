''' <summary>
''' Decimal rate for one service on a given date.
''' </summary>
Public Class TaxaCombustivel
    Public Property Data As Date
    Public Property Servico As String
    Public Property Valor As Decimal
End Class
