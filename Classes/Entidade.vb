''' <summary>
''' Aggregate of one entity: Guid key, code, name, tax number and a Particular flag, a main
''' EntidadeMorada plus address list, business areas, meetings, attachments, services, users and
''' pickup days, external account codes, a DataBaseFicha and its links; every list starts as
''' Nothing.
''' </summary>
Public Class Entidade
    Public Property Entidade As Guid
    Public Property Codigo As String
    Public Property Nome As String
    Public Property NIF As String
    Public Property Particular As Boolean
    Public Property Morada As EntidadeMorada
    Public Property Moradas As List(Of EntidadeMorada)
    Public Property AreasNegocio As List(Of String)
    Public Property Reunioes As List(Of Reuniao)
    Public Property Tabelas As List(Of EntidadeAnexo)
    Public Property Servicos As List(Of clsClienteServico)
    Public Property ContasExternas As EntidadeContaExterna
    Public Property Utilizadores As List(Of clsUtilizadores)
    Public Property FichaDataBase As DataBaseFicha
    Public Property LinksDataBase As List(Of String)
    Public Property DiasRecolha As List(Of UtilizadorDiaRecolha)
End Class
