''' <summary>
''' Holds one waybill that has a billing error: its number and series, the user and client, the
''' service, the recipient, follow-up notes and a date.
''' </summary>
Public Class clsCarta_Porte_Erro_Faturacao
    Public Property Carta_Porte As Integer
    Public Property Serie As String
    Public Property Utilizador As String
    Public Property Cliente As String
    Public Property Nome As String
    Public Property Servico As String
    Public Property NomeDestinatario As String
    Public Property CidadeDestinatario As String
    Public Property Seguimento_Observacoes As String
    Public Property Data As Date
End Class
