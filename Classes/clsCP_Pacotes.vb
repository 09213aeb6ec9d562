''' <summary>
''' One package of a CartaPorte: Short id, type, description, Decimal weight, three dimensions,
''' price and PesoV, external CartaPorte, number and Serie, state, barcode and two string ids, plus
''' Nota_Liquidacao with its series and Filial codes.
''' </summary>
Public Class clsCP_Pacotes
    Public Property Id_Pacote As Short
    Public Property Tipo_Pacote As String
    Public Property Descricao As String
    Public Property Peso As Decimal
    Public Property Comprimento As Decimal
    Public Property Largura As Decimal
    Public Property Altura As Decimal
    Public Property Preco As Decimal
    Public Property PesoV As Decimal
    Public Property Carta_Porte_Ext As String
    Public Property Carta_Porte As Integer
    Public Property Serie As String
    Public Property Estado As String
    Public Property BarCode As String
    Public Property ID_CP As String
    Public Property ID As String
    Public Property Nota_Liquidacao As Integer
    Public Property Cod_Serie_Nota_Liq As String
    Public Property Cod_Filial_Nota_Liq As String
End Class
