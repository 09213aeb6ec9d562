Namespace Logistica
    ''' <summary>
    ''' Full state of one stored box: Guid, barcode and Integer number, client and client name,
    ''' packing list, palette, client order, items, Localizador and clsPosicao_Logistica, entry
    ''' date, order and supplier, final client address and code, notes; exit date, scan date and
    ''' PedidoExpedicao are nullable and Nothing until set.
    ''' </summary>
    Public Class clsCaixa
        Public Property Palete As String
        Public Property PackingList As String
        Public Property PedidoCliente As String
        Public Property Itens As String
        Public Property BarCode As String
        Public Property Caixa As Guid
        Public Property Cliente As String
        Public Property Localizador As String
        Public Property Numero As Integer
        Public Property Posicao_Logistica As clsPosicao_Logistica
        Public Property Data_Entrada As Date
        Public Property Data_Saida As Date?
        Public Property Encomenda As String
        Public Property Fornecedor As String
        Public Property Cliente_Final As clsEnderecos
        Public Property Observacoes As String
        Public Property CodClienteFinal As String
        Public Property PedidoExpedicao As Guid?
        Public Property PedidoExpedicaoReferencia As String
        Public Property DataPicagem As Date?
        Public Property ClienteNome As String
    End Class
End Namespace
