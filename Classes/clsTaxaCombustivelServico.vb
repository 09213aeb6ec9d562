''' <summary>
''' Records a service's fuel surcharge amount from a date.
''' </summary>
Public Class clsTaxaCombustivelServico
    Public Property Servico As String
    Public Property Data As Date
    Public Property Valor As Decimal
End Class
