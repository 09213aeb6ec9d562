Public Class clsCarta_Porte_CODs
    Public Property Carta_Porte As Object
    Public Property Serie As Object
    Public Property Data_Entrada As Object
    Public Property Meio_Pagamento_Entrada As Object
    Public Property Meio_Pagamento_Saida As Object
    Public Property Caso As Object
    Public Property Observacoes As Object
    Public Property Documento_Assinado As Object
    Public Property Data_Entrega_Cliente As Object
    Public Property Assinatura As Object
    Public Property Valor As Object
    Public Property Data As Object
    Public Property Nome As Object
    Public Property NomeRemetente As Object
    Public Property NomeDestinatario As Object
    Public Property CidadeDestinatario As Object
    Public Property Observacoes_Pagamento As Object
    Public Property Num_Carta_Porte_Ext As Object
    Public Property FilialDestino As Object
    Public Property Selecionada As Object
End Class
