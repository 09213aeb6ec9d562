''' <summary>
''' Holds one waybill row with sender and recipient names, an amount, signature and delivery dates,
''' and a DAC text value. Selecionada is only a flag. ID_Envio is a nullable Guid and can be
''' Nothing.
''' </summary>
Public Class clsCarta_Porte_DACs
    Public Property Carta_Porte As Integer
    Public Property Serie As String
    Public Property Data As Date
    Public Property Nome As String
    Public Property NomeRemetente As String
    Public Property NomeDestinatario As String
    Public Property CidadeDestinatario As String
    Public Property Valor As Decimal
    Public Property Data_Entrada As Date
    Public Property Caso As Boolean
    Public Property Observacoes As String
    Public Property Documento_Assinado As Boolean
    Public Property Data_Entrega_Cliente As Date
    Public Property Assinatura As String
    Public Property Observacoes_Pagamento As String
    Public Property DAC As String
    Public Property Selecionada As Boolean
    Public Property ID_Envio As Guid?
End Class
