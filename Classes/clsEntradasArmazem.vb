''' <summary>
''' Holds one warehouse entry of a waybill. The waybill appears both as the CartaPorte string and as
''' Carta_Porte with Serie. The entry also carries route, courier, operator, destination branch and
''' package totals. Total_Pacotes is a Short, so it caps at 32767. Estados starts as an empty list,
''' not Nothing.
''' </summary>
Public Class clsEntradasArmazem
    Public Property CartaPorte As String
    Public Property Servico As String
    Public Property Data As Date
    Public Property Estado As String
    Public Property NomeRemetente As String
    Public Property NomeDestinatario As String
    Public Property CidadeDestinatario As String
    Public Property Tipo_Pacote As String
    Public Property Total_Pacotes As Short
    Public Property Total_Kgs As Decimal
    Public Property Serie As String
    Public Property Carta_Porte As Integer
    Public Property Rota As String
    Public Property Descricao As String
    Public Property Estafeta As String
    Public Property CodigoPostalDestino As String
    Public Property Operador As String
    Public Property FilialDestino As String
    Public Property Plataforma As String
    Public Property Estados As New List(Of clsCP_Estados)
End Class
