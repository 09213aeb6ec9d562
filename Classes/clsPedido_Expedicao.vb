''' <summary>
''' Holds one shipping request: the destination address, the full client account object, a reference
''' and a number. It also holds box locations from the Logistica namespace. ValorCobranca is a
''' nullable Decimal, so no amount is distinct from zero. CobrancaDinheiro and SemExpedicao are
''' separate flags.
''' </summary>
Public Class clsPedido_Expedicao
    Public Property Morada As clsMorada
    Public Property Pedido_Expedicao As Guid
    Public Property Cliente As clsUtilizadores
    Public Property Cliente_Final As String
    Public Property Referencia As String
    Public Property SemExpedicao As Boolean
    Public Property Numero As Long
    Public Property LocalizadorNCaixas As List(Of Logistica.clsLocalizadorNCaixas)
    Public Property ValorCobranca As Decimal?
    Public Property CobrancaDinheiro As Boolean
    Public Property Observacoes As String
    Public Property Operador As String
End Class
