''' <summary>
''' Holds one fuelling entry: vehicle and operator strings, a date, an Integer kilometre reading,
''' and Decimal amounts and litres, including AdBlue.
''' </summary>
Public Class Abastecimento
    Public Property Viatura As String
    Public Property Operador As String
    Public Property Data As Date
    Public Property KMs As Integer
    Public Property Valor As Decimal
    Public Property Litros As Decimal
    Public Property ValorAdBlue As Decimal
    Public Property LitrosAdBlue As Decimal
    Public Property Posto As String
End Class
