''' <summary>
''' Holds the system's settings in one object: the account lists, credentials and folder paths for
''' each carrier, the company's own sender details, and UPS shipper data. It also holds SMTP server
''' settings and the default branch, series and document type. It carries decimal amounts for
''' irregular boxes, national and international cash-on-delivery charges, and insurance percentages
''' with their minimum values. The List properties have no initializer, so each stays Nothing until
''' a loader assigns it. Code reading them must handle that.
''' </summary>
Public Class clsParametros
    Public Property UPS_User As String
    Public Property UPS_Password As String
    Public Property Envialia_Contas As List(Of String)
    Public Property Chronopost_Contas As List(Of String)
    Public Property ChronopostFolder As String
    Public Property Ochoa_Contas As List(Of String)
    Public Property Ochoa_Conta As String
    Public Property Ochoa_Password As String
    Public Property Medur_Conta As String
    Public Property Medur_Praca As String
    Public Property Transporta_Contas As List(Of String)
    Public Property TransportaContaDAC As String
    Public Property TransportaFolder As String
    Public Property Redur_Contas As List(Of String)
    Public Property Redur_Prefixo_Cliente As String
    Public Property Redur_Codigo_Cliente As String
    Public Property Redur_Codigo_Remetente As String
    Public Property Redur_Codigo_Produto As String
    Public Property Redur_Codigo_Documentacao As String
    Public Property Redur_TipodeMercancia As String
    Public Property RedurFolder As String
    Public Property GLS_Contas As List(Of String)
    Public Property GLSFile As String
    Public Property GLSFolder As String
    Public Property Caixa_Irregular_Valor As Decimal
    Public Property Contra_Reembolso_Internacional As Decimal
    Public Property Contra_Reembolso_Nacional As Decimal
    Public Property Seguro_Internacional_Percentagem As Decimal
    Public Property Seguro_Internacional_Valor_Minimo As Decimal
    Public Property Seguro_Nacional_Percentagem As Decimal
    Public Property Seguro_Nacional_Valor_Minimo As Decimal
    Public Property SMSTexto As String
    Public Property EmpresaNome As String
    Public Property EmpresaContacto As String
    Public Property EmpresaTelefone As String
    Public Property EmpresaMorada1 As String
    Public Property EmpresaMorada2 As String
    Public Property EmpresaCodigoPostal As String
    Public Property EmpresaLocalidade As String
    Public Property EmpresaPais As String
    Public Property SMTP_Server As String
    Public Property SMTP_User As String
    Public Property SMTP_Password As String
    Public Property SMTP_SSL As Boolean
    Public Property SMTP_Port As Integer
    Public Property Filial As String
    Public Property Serie As String
    Public Property TipoDoc As String
    Public Property Pasta_Upload_PODs As String
    Public Property UPS_Empresa As String
    Public Property UPS_Contacto As String
    Public Property UPS_Morada1 As String
    Public Property UPS_Morada2 As String
    Public Property UPS_Pais As String
    Public Property UPS_Localidade As String
    Public Property UPS_Telefone As String
    Public Property UPS_FAX As String
    Public Property UPS_NIF As String
    Public Property UPS_Conta_UPS As String
    Public Property UPS_PastaXML As String
    Public Property UPS_Contas As List(Of String)
    Public Property ImpressaoEspLevDireto As List(Of String)
    Public Property PastaTabelas As String
    Public Property PastaAnexos As String
    Public Property AprovacaoFreteClienteContas As List(Of String)
End Class
