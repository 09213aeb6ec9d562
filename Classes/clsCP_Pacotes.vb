Public Class clsCP_Pacotes
    Public Property Id_Pacote As Object
    Public Property Tipo_Pacote As Object
    Public Property Descricao As Object
    Public Property Peso As Object
    Public Property Comprimento As Object
    Public Property Largura As Object
    Public Property Altura As Object
    Public Property Preco As Object
    Public Property PesoV As Object
    Public Property Carta_Porte_Ext As Object
    Public Property Carta_Porte As Object
    Public Property Serie As Object
    Public Property Estado As Object
    Public Property BarCode As Object
    Public Property ID_CP As Object
    Public Property ID As Object
    Public Property Nota_Liquidacao As Object
    Public Property Cod_Serie_Nota_Liq As Object
    Public Property Cod_Filial_Nota_Liq As Object
End Class
