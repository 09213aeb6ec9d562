' Runs a stored procedure chosen by the caller with tracking filters and turns its two result sets
' into a list of clients, each holding its cartas porte with their pacotes attached. The first
' table has one row per carta porte. Each row is handed to Pesquisa_Cliente_Lista together with
' the client list to get the client it belongs to. The second table is converted once into
' clsCP_Pacotes objects and split among the cartas by matching ID.
Imports System.Data.SqlClient
Imports Classes


Partial Public Class dalCartas_Porte
    Inherits dalBase


#Region "DAL Function Base"

#End Region


    ''' <summary>
    ''' Returns ListaCrgClientes. It is empty when the procedure yields anything other than exactly
    ''' two tables, or when the first table has no rows. Data_Inicio and Data_Fim only reach the
    ''' procedure when Datas is True; otherwise both bounds are sent as DBNull.Value whatever dates
    ''' were passed.
    ''' </summary>
    Private Function CarregaCPSeguimento(ByVal SP As String, ByVal Servico As String, ByVal Datas As Boolean, ByVal Data_Inicio As Date, _
                                         ByVal Data_Fim As Date, ByVal Empresa As String, ByVal EnviosUrgentes As Boolean, ByVal Zona As String, ByVal Incidencias As Boolean)


        ' Accumulator handed to Pesquisa_Cliente_Lista on every row and returned at the end, so
        ' only clients held in this list reach the caller.
        Dim ListaCrgClientes As New List(Of clsCliente_Cartas_Porte)
        ' Stays Nothing unless the two-table check passes; the Nothing test before assigning
        ' Pacotes relies on that.
        Dim Lista_in As List(Of clsCP_Pacotes)


        ' The DataSet outlives the connection because Fill copies the rows into memory. The
        ' mapping loop below reads from this disconnected copy after the connection has been
        ' closed.
        Using ds As New DataSet

            Using cnn3 As New SqlConnection(StringCnn)
                cnn3.Open()
                Using da As New SqlDataAdapter(SP, cnn3)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    ' A timeout of 0 makes ADO.NET wait without limit, so a slow procedure blocks
                    ' the caller instead of raising a timeout.
                    da.SelectCommand.CommandTimeout = 0


                    ' The three strings and two Booleans pass through NullValueDB before being
                    ' sent; the dates are handled separately by the Datas flag.
                    da.SelectCommand.Parameters.AddWithValue("@Servico", NullValueDB(Servico))
                    ' Example: Datas = False with any Data_Inicio and Data_Fim sends null for both
                    ' @Data_Inicio and @Data_Fim, so the procedure sees no date range.
                    da.SelectCommand.Parameters.AddWithValue("@Data_Inicio", If(Datas = True, Data_Inicio, DBNull.Value))
                    da.SelectCommand.Parameters.AddWithValue("@Data_Fim", If(Datas = True, Data_Fim, DBNull.Value))
                    da.SelectCommand.Parameters.AddWithValue("@Empresa", NullValueDB(Empresa))
                    da.SelectCommand.Parameters.AddWithValue("@EnviosUrgentes", NullValueDB(EnviosUrgentes))
                    da.SelectCommand.Parameters.AddWithValue("@Zona", NullValueDB(Zona))
                    da.SelectCommand.Parameters.AddWithValue("@Incidencias", NullValueDB(Incidencias))

                    ' Each result set returned by the procedure becomes one table in order: the
                    ' cartas are Tables(0) and the pacotes are Tables(1).
                    da.Fill(ds)

                End Using
                cnn3.Close()
            End Using

            ' The count must be exactly 2. A procedure that returns one or three result sets skips
            ' all mapping, and an empty client list is returned without any error.
            If Not ds Is Nothing AndAlso ds.Tables.Count = 2 Then

                ' Built once before the loop so that each carta only filters this in-memory list
                ' instead of reading the second table again.
                Lista_in = getLista(Of clsCP_Pacotes)(ds.Tables(1), "")

                ' Every column named below must exist in the first result set; DataRow.Item throws
                ' ArgumentException for an unknown column name.
                For Each dr As DataRow In ds.Tables(0).Rows

                    ' The row's username and the row itself are passed along with the accumulator;
                    ' the returned client receives this carta.
                    Dim Cliente As clsCliente_Cartas_Porte = Pesquisa_Cliente_Lista(ListaCrgClientes, dr.Item("username"), dr)

                    Dim Cp As New clsSCartas_Porte
                    ' The carta is added before its fields are filled. Because it is an object
                    ' reference, the assignments below are still visible through
                    ' Cliente.Cartas_Porte.
                    Cliente.Cartas_Porte.Add(Cp)

                    ' A null Incidencia counts as False. The client flag is only ever raised here,
                    ' never cleared, so one flagged carta marks the client. Example: three cartas
                    ' with only the second flagged leaves Cliente.Incidencia True.
                    Cp.Incidencia = If(dr.Item("Incidencia") Is DBNull.Value, False, dr.Item("Incidencia"))
                    If Cp.Incidencia = True Then Cliente.Incidencia = True

                    ' ID is stored as a string because the pacote filter at the end compares
                    ' against this value.
                    Cp.ID = IIf(dr.Item("ID") Is DBNull.Value, Nothing, dr.Item("ID").ToString)
                    ' IIf evaluates both branches, which is harmless here since reading the item
                    ' twice has no side effect. Nothing assigned to a value-type property yields
                    ' that type's default, for example 0 or False.
                    Cp.CartaPorte = IIf(dr.Item("CartaPorte") Is DBNull.Value, Nothing, dr.Item("CartaPorte"))
                    Cp.Carta_Porte = IIf(dr.Item("Carta_Porte") Is DBNull.Value, Nothing, dr.Item("Carta_Porte"))
                    Cp.Serie = IIf(dr.Item("Serie") Is DBNull.Value, Nothing, dr.Item("Serie"))
                    Cp.Utilizador = IIf(dr.Item("Utilizador") Is DBNull.Value, Nothing, dr.Item("Utilizador"))
                    Cp.Cliente = IIf(dr.Item("Cliente") Is DBNull.Value, Nothing, dr.Item("Cliente"))
                    Cp.Servico = IIf(dr.Item("Servico") Is DBNull.Value, Nothing, dr.Item("Servico"))
                    Cp.De = IIf(dr.Item("De") Is DBNull.Value, Nothing, dr.Item("De"))
                    Cp.NomeRemetente = IIf(dr.Item("NomeRemetente") Is DBNull.Value, Nothing, dr.Item("NomeRemetente"))
                    Cp.TelefoneRemetente = IIf(dr.Item("TelefoneRemetente") Is DBNull.Value, Nothing, dr.Item("TelefoneRemetente"))
                    Cp.Morada1Remetente = IIf(dr.Item("Morada1Remetente") Is DBNull.Value, Nothing, dr.Item("Morada1Remetente"))
                    Cp.Morada2Remetente = IIf(dr.Item("Morada2Remetente") Is DBNull.Value, Nothing, dr.Item("Morada2Remetente"))
                    Cp.CodigoPostalRemetente = IIf(dr.Item("CodigoPostalRemetente") Is DBNull.Value, Nothing, dr.Item("CodigoPostalRemetente"))
                    Cp.CidadeRemetente = IIf(dr.Item("CidadeRemetente") Is DBNull.Value, Nothing, dr.Item("CidadeRemetente"))
                    Cp.PaisRemetente = IIf(dr.Item("PaisRemetente") Is DBNull.Value, Nothing, dr.Item("PaisRemetente"))
                    Cp.USA_EstadoRemetente = IIf(dr.Item("USA_EstadoRemetente") Is DBNull.Value, Nothing, dr.Item("USA_EstadoRemetente"))
                    Cp.Para = IIf(dr.Item("Para") Is DBNull.Value, Nothing, dr.Item("Para"))
                    Cp.NomeDestinatario = IIf(dr.Item("NomeDestinatario") Is DBNull.Value, Nothing, dr.Item("NomeDestinatario"))
                    Cp.TelefoneDestinatario = IIf(dr.Item("TelefoneDestinatario") Is DBNull.Value, Nothing, dr.Item("TelefoneDestinatario"))
                    Cp.Morada1Destinatario = IIf(dr.Item("Morada1Destinatario") Is DBNull.Value, Nothing, dr.Item("Morada1Destinatario"))
                    Cp.Morada2Destinatario = IIf(dr.Item("Morada2Destinatario") Is DBNull.Value, Nothing, dr.Item("Morada2Destinatario"))
                    Cp.CodigoPostalDestinatario = IIf(dr.Item("CodigoPostalDestinatario") Is DBNull.Value, Nothing, dr.Item("CodigoPostalDestinatario"))
                    Cp.CidadeDestinatario = IIf(dr.Item("CidadeDestinatario") Is DBNull.Value, Nothing, dr.Item("CidadeDestinatario"))
                    Cp.PaisDestinatario = IIf(dr.Item("PaisDestinatario") Is DBNull.Value, Nothing, dr.Item("PaisDestinatario"))
                    Cp.USA_EstadoDestinatario = IIf(dr.Item("USA_EstadoDestinatario") Is DBNull.Value, Nothing, dr.Item("USA_EstadoDestinatario"))
                    Cp.Tipo_Destinatario = IIf(dr.Item("Tipo_Destinatario") Is DBNull.Value, Nothing, dr.Item("Tipo_Destinatario"))
                    Cp.Contra_Reembolso = IIf(dr.Item("Contra_Reembolso") Is DBNull.Value, Nothing, dr.Item("Contra_Reembolso"))
                    Cp.Valor = IIf(dr.Item("Valor") Is DBNull.Value, Nothing, dr.Item("Valor"))
                    Cp.Contra_Reembolso_Valor = IIf(dr.Item("Contra_Reembolso_Valor") Is DBNull.Value, Nothing, dr.Item("Contra_Reembolso_Valor"))
                    Cp.Contra_Reembolso_Percentagem = IIf(dr.Item("Contra_Reembolso_Percentagem") Is DBNull.Value, Nothing, dr.Item("Contra_Reembolso_Percentagem"))
                    Cp.paga_observacoes = IIf(dr.Item("paga_observacoes") Is DBNull.Value, Nothing, dr.Item("paga_observacoes"))
                    Cp.Empresa_Externa = IIf(dr.Item("Empresa_Externa") Is DBNull.Value, Nothing, dr.Item("Empresa_Externa"))
                    Cp.Num_Carta_Porte_Ext = IIf(dr.Item("Num_Carta_Porte_Ext") Is DBNull.Value, Nothing, dr.Item("Num_Carta_Porte_Ext"))
                    Cp.Servico_Ext = IIf(dr.Item("Servico_Ext") Is DBNull.Value, Nothing, dr.Item("Servico_Ext"))
                    Cp.Total_Pacotes = IIf(dr.Item("Total_Pacotes") Is DBNull.Value, Nothing, dr.Item("Total_Pacotes"))
                    Cp.Total_Kgs = IIf(dr.Item("Total_Kgs") Is DBNull.Value, Nothing, dr.Item("Total_Kgs"))
                    Cp.Relacao = IIf(dr.Item("Relacao") Is DBNull.Value, Nothing, dr.Item("Relacao"))
                    Cp.Taxa_Combustivel = IIf(dr.Item("Taxa_Combustivel") Is DBNull.Value, Nothing, dr.Item("Taxa_Combustivel"))
                    Cp.Taxa_Combustivel_Desconto = IIf(dr.Item("Taxa_Combustivel_Desconto") Is DBNull.Value, Nothing, dr.Item("Taxa_Combustivel_Desconto"))
                    Cp.Total = IIf(dr.Item("Total") Is DBNull.Value, Nothing, dr.Item("Total"))
                    Cp.Data = IIf(dr.Item("Data") Is DBNull.Value, Nothing, dr.Item("Data"))
                    Cp.Estado = IIf(dr.Item("Estado") Is DBNull.Value, Nothing, dr.Item("Estado"))
                    Cp.Hora_Fecho = IIf(dr.Item("Hora_Fecho") Is DBNull.Value, Nothing, dr.Item("Hora_Fecho"))
                    Cp.validacao = IIf(dr.Item("validacao") Is DBNull.Value, Nothing, dr.Item("validacao"))
                    Cp.Tipo = IIf(dr.Item("Tipo") Is DBNull.Value, Nothing, dr.Item("Tipo"))
                    Cp.Pri_NumDoc = IIf(dr.Item("Pri_NumDoc") Is DBNull.Value, Nothing, dr.Item("Pri_NumDoc"))
                    Cp.Pri_TipoDoc = IIf(dr.Item("Pri_TipoDoc") Is DBNull.Value, Nothing, dr.Item("Pri_TipoDoc"))
                    Cp.Pri_Serie = IIf(dr.Item("Pri_Serie") Is DBNull.Value, Nothing, dr.Item("Pri_Serie"))
                    Cp.Pri_Filial = IIf(dr.Item("Pri_Filial") Is DBNull.Value, Nothing, dr.Item("Pri_Filial"))
                    Cp.Tipo_Pacote = IIf(dr.Item("Tipo_Pacote") Is DBNull.Value, Nothing, dr.Item("Tipo_Pacote"))
                    Cp.Pedido_Documento = IIf(dr.Item("Pedido_Documento") Is DBNull.Value, Nothing, dr.Item("Pedido_Documento"))
                    Cp.Pedido_Documento_Observacoes = IIf(dr.Item("Pedido_Documento_Observacoes") Is DBNull.Value, Nothing, dr.Item("Pedido_Documento_Observacoes"))
                    Cp.Forma_Irregular = IIf(dr.Item("Forma_Irregular") Is DBNull.Value, Nothing, dr.Item("Forma_Irregular"))
                    Cp.Valor_Forma_Irregular = IIf(dr.Item("Valor_Forma_Irregular") Is DBNull.Value, Nothing, dr.Item("Valor_Forma_Irregular"))
                    Cp.Seguro = IIf(dr.Item("Seguro") Is DBNull.Value, Nothing, dr.Item("Seguro"))
                    Cp.Valor_Mercadoria = IIf(dr.Item("Valor_Mercadoria") Is DBNull.Value, Nothing, dr.Item("Valor_Mercadoria"))
                    Cp.Seguro_Valor = IIf(dr.Item("Seguro_Valor") Is DBNull.Value, Nothing, dr.Item("Seguro_Valor"))
                    Cp.Seguro_Desconto = IIf(dr.Item("Seguro_Desconto") Is DBNull.Value, Nothing, dr.Item("Seguro_Desconto"))
                    Cp.Recolha_Entrega = IIf(dr.Item("Recolha_Entrega") Is DBNull.Value, Nothing, dr.Item("Recolha_Entrega"))
                    Cp.Recolha_Pacotes = IIf(dr.Item("Recolha_Pacotes") Is DBNull.Value, Nothing, dr.Item("Recolha_Pacotes"))
                    Cp.Seguimento_Observacoes = IIf(dr.Item("Seguimento_Observacoes") Is DBNull.Value, Nothing, dr.Item("Seguimento_Observacoes"))
                    ' Unlike its neighbours, a null Erro_Faturacao becomes False rather than
                    ' Nothing.
                    Cp.Erro_Faturacao = IIf(dr.Item("Erro_Faturacao") Is DBNull.Value, False, dr.Item("Erro_Faturacao"))
                    ' From here the If operator is used; it gives the same results as IIf for
                    ' these reads but only evaluates the branch it picks.
                    Cp.ReferenciaCliente = If(dr.Item("ReferenciaCliente") Is DBNull.Value, Nothing, dr.Item("ReferenciaCliente"))
                    Cp.AcompanhamentoManual = If(dr.Item("AcompanhamentoManual") Is DBNull.Value, False, dr.Item("AcompanhamentoManual"))
                    Cp.EntregaSabado = If(dr.Item("EntregaSabado") Is DBNull.Value, False, dr.Item("EntregaSabado"))
                    Cp.CartaPorteRecolha = If(dr.Item("CartaPorteRecolha") Is DBNull.Value, Nothing, dr.Item("CartaPorteRecolha"))
                    Cp.N_Recolha = If(dr.Item("N_Recolha") Is DBNull.Value, Nothing, dr.Item("N_Recolha"))
                    Cp.DataRecolha = If(dr.Item("DataRecolha") Is DBNull.Value, Nothing, dr.Item("DataRecolha"))
                    Cp.Recolhida = If(dr.Item("Recolhida") Is DBNull.Value, Nothing, dr.Item("Recolhida"))
                    Cp.TrackingURL = If(dr.Item("TrackingURL") Is DBNull.Value, Nothing, dr.Item("TrackingURL"))
                    ' A null EnvioUrgente becomes False, matching how Incidencia and the other
                    ' flags above are defaulted.
                    Cp.EnvioUrgente = If(dr.Item("EnvioUrgente") Is DBNull.Value, False, dr.Item("EnvioUrgente"))
                    Cp.Zona = If(dr.Item("Zona") Is DBNull.Value, Nothing, dr.Item("Zona"))

                    ' If getLista returned Nothing, Pacotes is left unassigned rather than set to
                    ' an empty list.
                    If Not Lista_in Is Nothing Then
                        ' Every carta gets its own new list, which may be empty. A pacote whose ID
                        ' matches several cartas appears in each of them. Each carta scans the
                        ' whole pacote list, so 1,000 cartas against 5,000 pacotes means 5,000,000
                        ' comparisons.
                        Cp.Pacotes = Lista_in.Where(Function(i) i.ID = Cp.ID).ToList
                    End If

                Next

            End If
        End Using

        ' The same list that was passed to Pesquisa_Cliente_Lista on every row is returned here.
        Return ListaCrgClientes

    End Function

End Class
