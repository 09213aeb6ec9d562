Namespace Logistica
    Public Class clsCaixa
        Public Property Palete As Object
        Public Property PackingList As Object
        Public Property PedidoCliente As Object
        Public Property Itens As Object
        Public Property BarCode As Object
        Public Property Caixa As Object
        Public Property Cliente As Object
        Public Property Localizador As Object
        Public Property Numero As Object
        Public Property Posicao_Logistica As Object
        Public Property Data_Entrada As Object
        Public Property Data_Saida As Object
        Public Property Encomenda As Object
        Public Property Fornecedor As Object
        Public Property Cliente_Final As Object
        Public Property Observacoes As Object
        Public Property CodClienteFinal As Object
        Public Property PedidoExpedicao As Object
        Public Property PedidoExpedicaoReferencia As Object
        Public Property DataPicagem As Object
        Public Property ClienteNome As Object
    End Class
End Namespace
