' Loads waybill follow-up records from stored procedures and groups them under per-user customer
' objects. CarregaCPSeguimentoReclamacao runs a procedure and expects two result sets. Each row of
' the first becomes a clsSCartas_Porte attached to the customer that Pesquisa_Cliente_Lista picks
' for the row's username. The second set is a flat package list, shared by all records and
' filtered per record by document number, series and branch. The public Ver_ functions pass a
' fixed procedure name and cast the Object result back to a typed list.
Imports Classes
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data.Common

Partial Public Class dalCartas_Porte
    Inherits dalBase

#Region "Seguimento"
    ''' <summary>
    ''' Although declared As Object, the result is the List(Of clsCliente_Cartas_Porte) built here;
    ''' when the procedure does not return exactly two tables that list is returned empty rather
    ''' than Nothing.
    ''' </summary>
    Private Function CarregaCPSeguimentoReclamacao(ByVal SP As String, ByVal Servico As String, ByVal Datas As Boolean, ByVal Data_Inicio As Date, ByVal Data_Fim As Date, ByVal Empresa As String) As Object
        ' Each row's customer is looked up in this list via Pesquisa_Cliente_Lista, and the same
        ' list is the method's result.
        Dim lst As New List(Of clsCliente_Cartas_Porte)
        Dim lstPacotes As List(Of clsCP_Pacotes)
        Using ds = New DataSet()
            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()
                ' The adapter runs SP as a stored procedure with exactly the four parameters
                ' below, so the procedure's signature must match these names.
                Using adp As New SqlDataAdapter(SP, cnn)
                    adp.SelectCommand.CommandType = CommandType.StoredProcedure
                    adp.SelectCommand.Parameters.AddWithValue("@Servico", DALConn.NullValueDB(Servico))
                    ' When Datas is False both dates go to the procedure as DBNull, so the
                    ' Data_Inicio and Data_Fim arguments are ignored; CObj gives both If branches
                    ' the common type Object, since Date and DBNull share no other type.
                    adp.SelectCommand.Parameters.AddWithValue("@Data_Inicio", If(Datas, CObj(Data_Inicio), DBNull.Value))
                    adp.SelectCommand.Parameters.AddWithValue("@Data_Fim", If(Datas, CObj(Data_Fim), DBNull.Value))
                    adp.SelectCommand.Parameters.AddWithValue("@Empresa", DALConn.NullValueDB(Empresa))
                    ' Fill adds one DataTable per result set in order, so Tables(0) holds the
                    ' waybill rows and Tables(1) the packages.
                    adp.Fill(ds)
                End Using
                cnn.Close()
            End Using
            ' Mapping runs after the connection has been disposed; the DataSet holds its own copy
            ' of the rows.
            If Not ds Is Nothing AndAlso ds.Tables.Count = 2 Then
                ' Loaded once for the whole call; every record below picks its packages from this
                ' single list.
                lstPacotes = DALConn.getLista(Of clsCP_Pacotes)(ds.Tables(1), "")
                For Each r As DataRow In ds.Tables(0).Rows
                    ' CStr throws if username is DBNull, so the procedure must always return a
                    ' value in that column.
                    Dim Cliente As clsCliente_Cartas_Porte = Pesquisa_Cliente_Lista(lst, CStr(r("username")), r)
                    Dim CPSeguimento As New clsSCartas_Porte
                    ' The record is added to its customer before its fields are set; because it is
                    ' the same object, the assignments that follow still appear in the customer's
                    ' list.
                    Cliente.Cartas_Porte.Add(CPSeguimento)
                    ' A null Incidencia counts as False.
                    CPSeguimento.Incidencia = If(r("Incidencia") Is DBNull.Value, False, r("Incidencia"))
                    ' A customer is flagged as soon as any one of its records has an incidence;
                    ' nothing in this loop sets the flag back to False.
                    If CPSeguimento.Incidencia Then Cliente.Incidencia = True
                    ' ID is stored as text whatever its column type, so a numeric ID of 42 becomes
                    ' "42".
                    CPSeguimento.ID = IIf(r("ID") Is DBNull.Value, Nothing, r("ID").ToString)
                    ' IIf evaluates both branches, so r(column) is read even when null, which only
                    ' returns DBNull; assigning Nothing yields the property type's default, for
                    ' example 0 for a numeric property.
                    CPSeguimento.CartaPorte = IIf(r("CartaPorte") Is DBNull.Value, Nothing, r("CartaPorte"))
                    CPSeguimento.Carta_Porte = IIf(r("Carta_Porte") Is DBNull.Value, Nothing, r("Carta_Porte"))
                    CPSeguimento.Serie = IIf(r("Serie") Is DBNull.Value, Nothing, r("Serie"))
                    CPSeguimento.Utilizador = IIf(r("Utilizador") Is DBNull.Value, Nothing, r("Utilizador"))
                    CPSeguimento.Cliente = IIf(r("Cliente") Is DBNull.Value, Nothing, r("Cliente"))
                    CPSeguimento.Servico = IIf(r("Servico") Is DBNull.Value, Nothing, r("Servico"))
                    CPSeguimento.De = IIf(r("De") Is DBNull.Value, Nothing, r("De"))


                    ' Sender fields follow, each copied with the same null-to-Nothing rule.
                    CPSeguimento.NomeRemetente = IIf(r("NomeRemetente") Is DBNull.Value, Nothing, r("NomeRemetente"))
                    CPSeguimento.TelefoneRemetente = IIf(r("TelefoneRemetente") Is DBNull.Value, Nothing, r("TelefoneRemetente"))
                    CPSeguimento.Morada1Remetente = IIf(r("Morada1Remetente") Is DBNull.Value, Nothing, r("Morada1Remetente"))
                    CPSeguimento.Morada2Remetente = IIf(r("Morada2Remetente") Is DBNull.Value, Nothing, r("Morada2Remetente"))
                    CPSeguimento.CodigoPostalRemetente = IIf(r("CodigoPostalRemetente") Is DBNull.Value, Nothing, r("CodigoPostalRemetente"))
                    CPSeguimento.CidadeRemetente = IIf(r("CidadeRemetente") Is DBNull.Value, Nothing, r("CidadeRemetente"))
                    CPSeguimento.PaisRemetente = IIf(r("PaisRemetente") Is DBNull.Value, Nothing, r("PaisRemetente"))
                    CPSeguimento.USA_EstadoRemetente = IIf(r("USA_EstadoRemetente") Is DBNull.Value, Nothing, r("USA_EstadoRemetente"))
                    CPSeguimento.Para = IIf(r("Para") Is DBNull.Value, Nothing, r("Para"))

                    ' Recipient fields mirror the sender block one for one.
                    CPSeguimento.NomeDestinatario = IIf(r("NomeDestinatario") Is DBNull.Value, Nothing, r("NomeDestinatario"))
                    CPSeguimento.TelefoneDestinatario = IIf(r("TelefoneDestinatario") Is DBNull.Value, Nothing, r("TelefoneDestinatario"))
                    CPSeguimento.Morada1Destinatario = IIf(r("Morada1Destinatario") Is DBNull.Value, Nothing, r("Morada1Destinatario"))
                    CPSeguimento.Morada2Destinatario = IIf(r("Morada2Destinatario") Is DBNull.Value, Nothing, r("Morada2Destinatario"))
                    CPSeguimento.CodigoPostalDestinatario = IIf(r("CodigoPostalDestinatario") Is DBNull.Value, Nothing, r("CodigoPostalDestinatario"))
                    CPSeguimento.CidadeDestinatario = IIf(r("CidadeDestinatario") Is DBNull.Value, Nothing, r("CidadeDestinatario"))
                    CPSeguimento.PaisDestinatario = IIf(r("PaisDestinatario") Is DBNull.Value, Nothing, r("PaisDestinatario"))
                    CPSeguimento.USA_EstadoDestinatario = IIf(r("USA_EstadoDestinatario") Is DBNull.Value, Nothing, r("USA_EstadoDestinatario"))

                    ' Charges, cash-on-delivery and totals; Nothing lands as each property's
                    ' default, so a missing amount becomes 0 if the property is numeric.
                    CPSeguimento.Tipo_Destinatario = IIf(r("Tipo_Destinatario") Is DBNull.Value, Nothing, r("Tipo_Destinatario"))
                    CPSeguimento.Contra_Reembolso = IIf(r("Contra_Reembolso") Is DBNull.Value, Nothing, r("Contra_Reembolso"))
                    CPSeguimento.Valor = IIf(r("Valor") Is DBNull.Value, Nothing, r("Valor"))
                    CPSeguimento.Contra_Reembolso_Valor = IIf(r("Contra_Reembolso_Valor") Is DBNull.Value, Nothing, r("Contra_Reembolso_Valor"))
                    CPSeguimento.Contra_Reembolso_Percentagem = IIf(r("Contra_Reembolso_Percentagem") Is DBNull.Value, Nothing, r("Contra_Reembolso_Percentagem"))
                    CPSeguimento.paga_observacoes = IIf(r("paga_observacoes") Is DBNull.Value, Nothing, r("paga_observacoes"))
                    CPSeguimento.Empresa_Externa = IIf(r("Empresa_Externa") Is DBNull.Value, Nothing, r("Empresa_Externa"))
                    CPSeguimento.Num_Carta_Porte_Ext = IIf(r("Num_Carta_Porte_Ext") Is DBNull.Value, Nothing, r("Num_Carta_Porte_Ext"))
                    CPSeguimento.Servico_Ext = IIf(r("Servico_Ext") Is DBNull.Value, Nothing, r("Servico_Ext"))
                    CPSeguimento.Total_Pacotes = IIf(r("Total_Pacotes") Is DBNull.Value, Nothing, r("Total_Pacotes"))
                    CPSeguimento.Total_Kgs = IIf(r("Total_Kgs") Is DBNull.Value, Nothing, r("Total_Kgs"))
                    CPSeguimento.Relacao = IIf(r("Relacao") Is DBNull.Value, Nothing, r("Relacao"))
                    CPSeguimento.Taxa_Combustivel = IIf(r("Taxa_Combustivel") Is DBNull.Value, Nothing, r("Taxa_Combustivel"))
                    CPSeguimento.Taxa_Combustivel_Desconto = IIf(r("Taxa_Combustivel_Desconto") Is DBNull.Value, Nothing, r("Taxa_Combustivel_Desconto"))
                    CPSeguimento.Total = IIf(r("Total") Is DBNull.Value, Nothing, r("Total"))
                    CPSeguimento.Data = IIf(r("Data") Is DBNull.Value, Nothing, r("Data"))
                    CPSeguimento.Estado = IIf(r("Estado") Is DBNull.Value, Nothing, r("Estado"))
                    CPSeguimento.Hora_Fecho = IIf(r("Hora_Fecho") Is DBNull.Value, Nothing, r("Hora_Fecho"))
                    CPSeguimento.validacao = IIf(r("validacao") Is DBNull.Value, Nothing, r("validacao"))
                    CPSeguimento.Tipo = IIf(r("Tipo") Is DBNull.Value, Nothing, r("Tipo"))

                    ' These three fields are the keys later used to match packages to this record.
                    CPSeguimento.Pri_NumDoc = IIf(r("Pri_NumDoc") Is DBNull.Value, Nothing, r("Pri_NumDoc"))
                    CPSeguimento.Pri_TipoDoc = IIf(r("Pri_TipoDoc") Is DBNull.Value, Nothing, r("Pri_TipoDoc"))
                    CPSeguimento.Pri_Serie = IIf(r("Pri_Serie") Is DBNull.Value, Nothing, r("Pri_Serie"))
                    CPSeguimento.Pri_Filial = IIf(r("Pri_Filial") Is DBNull.Value, Nothing, r("Pri_Filial"))

                    CPSeguimento.Tipo_Pacote = IIf(r("Tipo_Pacote") Is DBNull.Value, Nothing, r("Tipo_Pacote"))
                    CPSeguimento.Pedido_Documento = IIf(r("Pedido_Documento") Is DBNull.Value, Nothing, r("Pedido_Documento"))
                    CPSeguimento.Pedido_Documento_Observacoes = IIf(r("Pedido_Documento_Observacoes") Is DBNull.Value, Nothing, r("Pedido_Documento_Observacoes"))
                    CPSeguimento.Forma_Irregular = IIf(r("Forma_Irregular") Is DBNull.Value, Nothing, r("Forma_Irregular"))
                    CPSeguimento.Valor_Forma_Irregular = IIf(r("Valor_Forma_Irregular") Is DBNull.Value, Nothing, r("Valor_Forma_Irregular"))
                    CPSeguimento.Seguro = IIf(r("Seguro") Is DBNull.Value, Nothing, r("Seguro"))
                    CPSeguimento.Valor_Mercadoria = IIf(r("Valor_Mercadoria") Is DBNull.Value, Nothing, r("Valor_Mercadoria"))
                    CPSeguimento.Seguro_Valor = IIf(r("Seguro_Valor") Is DBNull.Value, Nothing, r("Seguro_Valor"))
                    CPSeguimento.Seguro_Desconto = IIf(r("Seguro_Desconto") Is DBNull.Value, Nothing, r("Seguro_Desconto"))

                    CPSeguimento.Recolha_Entrega = IIf(r("Recolha_Entrega") Is DBNull.Value, Nothing, r("Recolha_Entrega"))
                    CPSeguimento.Recolha_Pacotes = IIf(r("Recolha_Pacotes") Is DBNull.Value, Nothing, r("Recolha_Pacotes"))
                    CPSeguimento.Seguimento_Observacoes = IIf(r("Seguimento_Observacoes") Is DBNull.Value, Nothing, r("Seguimento_Observacoes"))
                    ' Unlike the fields above, a null Erro_Faturacao is explicitly False.
                    CPSeguimento.Erro_Faturacao = IIf(r("Erro_Faturacao") Is DBNull.Value, False, r("Erro_Faturacao"))

                    ' From here the If operator replaces IIf; it evaluates only the chosen branch,
                    ' and the values assigned are the same.
                    CPSeguimento.ReferenciaCliente = If(r("ReferenciaCliente") Is DBNull.Value, Nothing, r("ReferenciaCliente"))
                    ' AcompanhamentoManual, EntregaSabado and EnvioUrgente, like Erro_Faturacao,
                    ' default to False on null instead of Nothing.
                    CPSeguimento.AcompanhamentoManual = If(r("AcompanhamentoManual") Is DBNull.Value, False, r("AcompanhamentoManual"))
                    CPSeguimento.EntregaSabado = If(r("EntregaSabado") Is DBNull.Value, False, r("EntregaSabado"))
                    CPSeguimento.CartaPorteRecolha = If(r("CartaPorteRecolha") Is DBNull.Value, Nothing, r("CartaPorteRecolha"))
                    CPSeguimento.N_Recolha = If(r("N_Recolha") Is DBNull.Value, Nothing, r("N_Recolha"))
                    CPSeguimento.DataRecolha = If(r("DataRecolha") Is DBNull.Value, Nothing, r("DataRecolha"))
                    CPSeguimento.Recolhida = If(r("Recolhida") Is DBNull.Value, Nothing, r("Recolhida"))
                    CPSeguimento.TrackingURL = If(r("TrackingURL") Is DBNull.Value, Nothing, r("TrackingURL"))
                    CPSeguimento.EnvioUrgente = If(r("EnvioUrgente") Is DBNull.Value, False, r("EnvioUrgente"))
                    ' A package belongs to the record only when Nota_Liquidacao,
                    ' Cod_Serie_Nota_Liq and Cod_Filial_Nota_Liq all equal the record's
                    ' Pri_NumDoc, Pri_Serie and Pri_Filial; a record with no matches gets an empty
                    ' list, and if lstPacotes is Nothing, Pacotes is left unassigned.
                    If Not lstPacotes Is Nothing Then CPSeguimento.Pacotes = lstPacotes.Where(Function(a) a.Nota_Liquidacao = CPSeguimento.Pri_NumDoc AndAlso
                                                                            a.Cod_Serie_Nota_Liq = CPSeguimento.Pri_Serie AndAlso
                                                                            a.Cod_Filial_Nota_Liq = CPSeguimento.Pri_Filial).ToList
                Next
            End If
        End Using

        ' Holds every customer referenced by the rows, each carrying all its records; empty when
        ' nothing was mapped.
        Return lst
    End Function
    ''' <summary>
    ''' Passes the general follow-up procedure name to CarregaCPSeguimento along with the
    ''' urgent-shipment, zone and incidence filters, then casts its Object result; CType throws
    ''' InvalidCastException if that result is not this list type.
    ''' </summary>
    Public Function Ver_CP_Seguimentos(ByVal Servico As String, ByVal Datas As Boolean, ByVal Data_Inicio As Date, ByVal Data_Fim As Date, ByVal Empresa As String, ByVal EnviosUrgentes As Boolean, ByVal Zona As String, ByVal Incidencias As Boolean) As List(Of clsCliente_Cartas_Porte)
        Return CType(CarregaCPSeguimento("ver_Cartas_Porte_Seguimento", Servico, Datas, Data_Inicio, Data_Fim, Empresa, EnviosUrgentes, Zona, Incidencias), List(Of clsCliente_Cartas_Porte))
    End Function
    ''' <summary>
    ''' Uses the reclaimed-shipments procedure through CarregaCPSeguimentoReclamacao, which accepts
    ''' only service, date range and company, with no urgent, zone or incidence filter.
    ''' </summary>
    Public Function Ver_CP_SeguimentosReclamadas(ByVal Servico As String, ByVal Datas As Boolean, ByVal Data_Inicio As Date, ByVal Data_Fim As Date, ByVal Empresa As String) As List(Of clsCliente_Cartas_Porte)
        Return CType(CarregaCPSeguimentoReclamacao("ver_Cartas_Porte_Seguimento_Reclamadas", Servico, Datas, Data_Inicio, Data_Fim, Empresa), List(Of clsCliente_Cartas_Porte))
    End Function

#End Region


End Class
