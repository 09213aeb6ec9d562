' Reads and writes export requests through stored procedures on the connection string held by
' DALConn. Every database method opens its own connection, runs one procedure and disposes
' everything before returning, so calls share no connection or transaction and can come in any
' order. Writes send either an XML list of series and number pairs, a serialized whole request, or
' plain identifiers and flags. The two readers fill a DataSet with several result sets and stitch
' the rows into request objects with nested consignment-note lists, matching child rows to parents
' by key columns. The only state kept between calls is the single cached instance handed out by
' GetInstance.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Linq
Imports Transportes.Global.Common.TextFormat

''' <summary>
''' Data-access class built on dalBase; callers normally reach it through GetInstance instead of
''' constructing it.
''' </summary>
Public Class PedidosExportacao
    Inherits dalBase
    ''' <summary>
    ''' Holds the one instance GetInstance hands out; it is created on the first call and then
    ''' reused for every later call.
    ''' </summary>
    Private Shared MinhaInstancia As PedidosExportacao

    ''' <summary>
    ''' Creates the instance lazily on first use and returns the same object afterwards; the result
    ''' is set by assigning to the function name.
    ''' </summary>
    Public Shared Function GetInstance() As PedidosExportacao
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New PedidosExportacao
        End If

        GetInstance = MinhaInstancia
    End Function


    ''' <summary>
    ''' Marks the given export request as sent by passing its numeric id to the registering
    ''' procedure; nothing is read back.
    ''' </summary>
    Public Sub RegistarEnvio(Pedido As Long)
        ' The Using blocks close and dispose the connection and command even if the procedure
        ' raises an error, which then propagates to the caller.
        Using cnt As New SqlConnection(DALConn.StringCnn)
            cnt.Open()
            Using cmd As New SqlCommand("RegistarPedidoExportacaoEnvio", cnt)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@PedidoExportacao", Pedido)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Inserts one export request, sending Modelo, Nome and Operador as scalar parameters and its
    ''' consignment notes packed into one XML string.
    ''' </summary>
    Public Sub Inserir(umPedido As Classes.PedidoExportacao)
        Using cnt As New SqlConnection(DALConn.StringCnn)
            cnt.Open()

            Using cmd As New SqlCommand("InserirPedidoExportacao", cnt)
                cmd.CommandType = CommandType.StoredProcedure

                ' These three values go through NullValueDB from the base class before being
                ' bound.
                cmd.Parameters.AddWithValue("@Modelo", NullValueDB(umPedido.Modelo))
                cmd.Parameters.AddWithValue("@Nome", NullValueDB(umPedido.Nome))
                cmd.Parameters.AddWithValue("@Operador", NullValueDB(umPedido.Operador))

                ' Builds the XML by joining per-note fragments. For notes (Serie A, Carta_Porte
                ' 10) and (Serie B, 11) the parameter becomes
                ' <CARTASPORTE><CARTAPORTE><SERIE>A</SERIE><NUMERO>10</NUMERO></CARTAPORTE><CARTAPORTE><SERIE>B</SERIE><NUMERO>11</NUMERO></CARTAPORTE></CARTASPORTE>.
                ' An empty list yields one empty CARTAPORTE element, and CartasPorte must not be
                ' Nothing or Select throws before the procedure runs.
                cmd.Parameters.AddWithValue("@CartasPorte", "<CARTASPORTE><CARTAPORTE>" + String.Join("</CARTAPORTE><CARTAPORTE>", umPedido.CartasPorte.Select(Function(x) New String(String.Format("<SERIE>{0}</SERIE><NUMERO>{1}</NUMERO>", x.Serie, x.Carta_Porte))).ToArray()) + "</CARTAPORTE></CARTASPORTE>")

                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub


    ''' <summary>
    ''' Inserts export requests by sending the whole request object, serialized by TextFormatHelper,
    ''' as a single parameter, unlike Inserir, which sends only selected fields.
    ''' </summary>
    Public Sub InserirPedidos(umPedido As Classes.PedidoExportacao)
        Using cnt As New SqlConnection(DALConn.StringCnn)
            cnt.Open()

            Using cmd As New SqlCommand("InserirPedidosExportacao", cnt)
                cmd.CommandType = CommandType.StoredProcedure

                'Pedido Info          
                cmd.Parameters.AddWithValue("@Pedido", TextFormatHelper.SerializeObject(umPedido))

                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Loads the requests still waiting to be exported; emErro is passed straight to the procedure,
    ''' which decides whether requests in error are the ones returned.
    ''' </summary>
    Public Function getPedidosExportacaoPorExportar(Optional emErro As Boolean = False) As List(Of Classes.PedidoExportacao)
        Dim lista As New List(Of Classes.PedidoExportacao)
        ' The DataSet outlives the connection so the rows can be mapped after the connection has
        ' been closed.
        Using ds As New DataSet
            Using cn As New SqlClient.SqlConnection(DALConn.StringCnn)
                cn.Open()
                Using da As New SqlClient.SqlDataAdapter("getPedidosExportacaoPorExportar", cn)
                    With da.SelectCommand
                        .CommandType = CommandType.StoredProcedure
                        .Parameters.AddWithValue("@emErro", emErro)
                    End With
                    ' The procedure's result sets land in ds.Tables in order: index 0 holds
                    ' requests, 1 consignment notes, 2 packages, and the mapping below depends on
                    ' that order.
                    da.Fill(ds)
                    cn.Close()
                End Using
            End Using
            ' Mapping happens only when exactly three tables come back; any other shape leaves the
            ' list empty and the method returns no requests rather than failing.
            If Not ds Is Nothing AndAlso ds.Tables.Count = 3 Then
                ' Table 0 becomes the top-level request objects; their CartasPorte lists are
                ' filled in the loops below.
                lista = getLista(Of Classes.PedidoExportacao)(ds.Tables(0), "")

                ' For every request, all of table 1 is scanned again, so the work grows with
                ' requests times note rows.
                For Each P In lista
                    ' A note row belongs to a request when its PedidoExportacao column, as
                    ' lowercased text, equals the request's PedidoExportacao value.
                    For Each D As DataRow In (From rowDet In ds.Tables(1).Rows
                                  Where rowDet("PedidoExportacao").ToString.ToLower = P.PedidoExportacao).ToList

                        ' Each matching row becomes a new note object; fields are copied one by
                        ' one from the row.
                        Dim CP As New Classes.clsCartas_Porte
                        With CP
                            ' IIf evaluates both branches before choosing, so D("ID").ToString
                            ' runs even for DBNull; the null test still decides the result, giving
                            ' Nothing for a null column.
                            .ID = IIf(D("ID") Is DBNull.Value, Nothing, D("ID").ToString)
                            ' If, unlike IIf, evaluates only the branch it picks; both forms here
                            ' give Nothing for a null column and the raw value otherwise.
                            .CartaPorte = If(D("CartaPorte") Is DBNull.Value, Nothing, D("CartaPorte"))
                            .Carta_Porte = IIf(D("Carta_Porte") Is DBNull.Value, Nothing, D("Carta_Porte"))
                            .Serie = IIf(D("Serie") Is DBNull.Value, Nothing, D("Serie"))
                            .Utilizador = IIf(D("Utilizador") Is DBNull.Value, Nothing, D("Utilizador"))
                            .Cliente = IIf(D("Cliente") Is DBNull.Value, Nothing, D("Cliente"))
                            .Servico = IIf(D("Servico") Is DBNull.Value, Nothing, D("Servico"))
                            .De = IIf(D("De") Is DBNull.Value, Nothing, D("De"))
                            .NomeRemetente = IIf(D("NomeRemetente") Is DBNull.Value, Nothing, D("NomeRemetente"))
                            .TelefoneRemetente = IIf(D("TelefoneRemetente") Is DBNull.Value, Nothing, D("TelefoneRemetente"))
                            .Morada1Remetente = IIf(D("Morada1Remetente") Is DBNull.Value, Nothing, D("Morada1Remetente"))
                            .Morada2Remetente = IIf(D("Morada2Remetente") Is DBNull.Value, Nothing, D("Morada2Remetente"))
                            .CodigoPostalRemetente = IIf(D("CodigoPostalRemetente") Is DBNull.Value, Nothing, D("CodigoPostalRemetente"))
                            .CidadeRemetente = IIf(D("CidadeRemetente") Is DBNull.Value, Nothing, D("CidadeRemetente"))
                            .PaisRemetente = IIf(D("PaisRemetente") Is DBNull.Value, Nothing, D("PaisRemetente"))
                            .Para = IIf(D("Para") Is DBNull.Value, Nothing, D("Para"))
                            .NomeDestinatario = IIf(D("NomeDestinatario") Is DBNull.Value, Nothing, D("NomeDestinatario"))
                            .TelefoneDestinatario = IIf(D("TelefoneDestinatario") Is DBNull.Value, Nothing, D("TelefoneDestinatario"))
                            .Morada1Destinatario = IIf(D("Morada1Destinatario") Is DBNull.Value, Nothing, D("Morada1Destinatario"))
                            .Morada2Destinatario = IIf(D("Morada2Destinatario") Is DBNull.Value, Nothing, D("Morada2Destinatario"))
                            .CodigoPostalDestinatario = IIf(D("CodigoPostalDestinatario") Is DBNull.Value, Nothing, D("CodigoPostalDestinatario"))
                            .CidadeDestinatario = IIf(D("CidadeDestinatario") Is DBNull.Value, Nothing, D("CidadeDestinatario"))
                            .PaisDestinatario = IIf(D("PaisDestinatario") Is DBNull.Value, Nothing, D("PaisDestinatario"))
                            .Tipo_Destinatario = IIf(D("Tipo_Destinatario") Is DBNull.Value, Nothing, D("Tipo_Destinatario"))
                            .Contra_Reembolso = IIf(D("Contra_Reembolso") Is DBNull.Value, Nothing, D("Contra_Reembolso"))
                            .CobrancaDinheiro = IIf(D("CobrancaDinheiro") Is DBNull.Value, Nothing, D("CobrancaDinheiro"))
                            .Valor = IIf(D("Valor") Is DBNull.Value, Nothing, D("Valor"))
                            ' Percentages and money amounts such as this one default to 0 when
                            ' null, while most text and id columns default to Nothing.
                            .Contra_Reembolso_Percentagem = IIf(D("Contra_Reembolso_Percentagem") Is DBNull.Value, 0, D("Contra_Reembolso_Percentagem"))
                            .paga_observacoes = IIf(D("paga_observacoes") Is DBNull.Value, Nothing, D("paga_observacoes"))
                            .Empresa_Externa = IIf(D("Empresa_Externa") Is DBNull.Value, Nothing, D("Empresa_Externa"))
                            .Num_Carta_Porte_Ext = IIf(D("Num_Carta_Porte_Ext") Is DBNull.Value, Nothing, D("Num_Carta_Porte_Ext"))
                            .Servico_Ext = IIf(D("Servico_Ext") Is DBNull.Value, Nothing, D("Servico_Ext"))
                            .Total_Pacotes = IIf(D("Total_Pacotes") Is DBNull.Value, Nothing, D("Total_Pacotes"))
                            .Total_Kgs = IIf(D("Total_Kgs") Is DBNull.Value, Nothing, D("Total_Kgs"))
                            .Relacao = IIf(D("Relacao") Is DBNull.Value, Nothing, D("Relacao"))
                            .Taxa_Combustivel = IIf(D("Taxa_Combustivel") Is DBNull.Value, Nothing, D("Taxa_Combustivel"))
                            .Taxa_Combustivel_Desconto = IIf(D("Taxa_Combustivel_Desconto") Is DBNull.Value, 0, D("Taxa_Combustivel_Desconto"))
                            .Total = IIf(D("Total") Is DBNull.Value, Nothing, D("Total"))
                            .Data = IIf(D("Data") Is DBNull.Value, Nothing, D("Data"))
                            .Estado = IIf(D("Estado") Is DBNull.Value, Nothing, D("Estado"))
                            .Tipo = IIf(D("Tipo") Is DBNull.Value, Nothing, D("Tipo"))
                            .validacao = IIf(D("Validacao") Is DBNull.Value, Nothing, D("Validacao"))
                            .Pri_NumDoc = IIf(D("Pri_NumDoc") Is DBNull.Value, Nothing, D("Pri_NumDoc"))
                            .Pri_TipoDoc = IIf(D("Pri_TipoDoc") Is DBNull.Value, Nothing, D("Pri_TipoDoc"))
                            .Pri_Serie = IIf(D("Pri_Serie") Is DBNull.Value, Nothing, D("Pri_Serie"))
                            .Pri_Filial = IIf(D("Pri_Filial") Is DBNull.Value, Nothing, D("Pri_Filial"))
                            .Tipo_Pacote = IIf(D("Tipo_Pacote") Is DBNull.Value, Nothing, D("Tipo_Pacote"))
                            .Pedido_Documento = IIf(D("Pedido_Documento") Is DBNull.Value, Nothing, D("Pedido_Documento"))
                            .Pedido_Documento_Observacoes = IIf(D("Pedido_Documento_Observacoes") Is DBNull.Value, Nothing, D("Pedido_Documento_Observacoes"))
                            .ReferenciaCliente = IIf(D("ReferenciaCliente") Is DBNull.Value, Nothing, D("ReferenciaCliente"))
                            ' Flag columns such as Forma_Irregular, Seguro and Recolha_Entrega
                            ' default to False when null, so a missing value reads as not set.
                            .Forma_Irregular = IIf(D("Forma_Irregular") Is DBNull.Value, False, D("Forma_Irregular"))
                            .Valor_Forma_Irregular = IIf(D("Valor_Forma_Irregular") Is DBNull.Value, 0, D("Valor_Forma_Irregular"))
                            .Seguro = IIf(D("Seguro") Is DBNull.Value, False, D("Seguro"))
                            .Valor_Mercadoria = IIf(D("Valor_Mercadoria") Is DBNull.Value, 0, D("Valor_Mercadoria"))
                            .Seguro_Valor = IIf(D("Seguro_Valor") Is DBNull.Value, 0, D("Seguro_Valor"))
                            .Seguro_Desconto = IIf(D("Seguro_Desconto") Is DBNull.Value, 0, D("Seguro_Desconto"))
                            .USA_EstadoRemetente = IIf(D("USA_EstadoRemetente") Is DBNull.Value, Nothing, D("USA_EstadoRemetente"))
                            .USA_EstadoDestinatario = IIf(D("USA_EstadoDestinatario") Is DBNull.Value, Nothing, D("USA_EstadoDestinatario"))
                            .Recolha_Entrega = IIf(D("Recolha_Entrega") Is DBNull.Value, False, D("Recolha_Entrega"))
                            .Recolha_Pacotes = IIf(D("Recolha_Pacotes") Is DBNull.Value, 0, D("Recolha_Pacotes"))
                            ' Date columns become an empty Nullable(Of DateTime) when null, so the
                            ' property holds no date rather than a default date.
                            .DataEntregaInicial = If(D("DataEntregaInicial") Is DBNull.Value, New Nullable(Of DateTime), D("DataEntregaInicial"))
                            .DataEntregaFinal = If(D("DataEntregaFinal") Is DBNull.Value, New Nullable(Of DateTime), D("DataEntregaFinal"))
                            .EntregaRecolhaMorada = IIf(D("EntregaRecolhaMorada") Is DBNull.Value, 0, D("EntregaRecolhaMorada"))
                            .GoExpressAccountCode = If(D("GoExpressAccountCode") Is DBNull.Value, Nothing, D("GoExpressAccountCode"))
                            .Filial = If(D("Filial") Is DBNull.Value, Nothing, D("Filial"))
                            ' Guid columns likewise become an empty Nullable(Of Guid) when the
                            ' column is null.
                            .CTTExpressoAuthenticationID = If(D("CTTExpressoAuthenticationID") Is DBNull.Value, New Nullable(Of Guid), D("CTTExpressoAuthenticationID"))
                            .CTTExpressoClientId = If(D("CTTExpressoClientId") Is DBNull.Value, Nothing, D("CTTExpressoClientId"))
                            .CTTExpressoContractId = If(D("CTTExpressoContractId") Is DBNull.Value, Nothing, D("CTTExpressoContractId"))
                            .CTTExpressoUserId = If(D("CTTExpressoUserId") Is DBNull.Value, New Nullable(Of Guid), D("CTTExpressoUserId"))
                            .FilialDestino = If(D("FilialDestino") Is DBNull.Value, Nothing, D("FilialDestino"))
                            ' NomeCliente and NomeServico fall back to 0, not Nothing, when the
                            ' column is null.
                            .NomeCliente = IIf(D("NomeCliente") Is DBNull.Value, 0, D("NomeCliente"))
                            .NomeServico = IIf(D("NomeServico") Is DBNull.Value, 0, D("NomeServico"))

                            ' Packages come from table 2 and belong to this note when Carta_Porte
                            ' is equal and Serie matches ignoring case. AndAlso tests Serie only
                            ' on rows whose Carta_Porte matches, so a note with Serie Nothing
                            ' fails only if such a row exists.
                            For Each DET As DataRow In (From rowDet In ds.Tables(2).Rows
                                            Where rowDet("Carta_Porte") = CP.Carta_Porte AndAlso
                                                    rowDet("Serie").ToString.ToLower = CP.Serie.ToLower).ToList

                                ' Each package row is copied into a new package object; every null
                                ' column becomes Nothing.
                                Dim Pacote As New Classes.clsCP_Pacotes
                                Pacote.Id_Pacote = If(DET("Id_Pacote") Is DBNull.Value, Nothing, DET("Id_Pacote"))
                                Pacote.Tipo_Pacote = If(DET("Tipo_Pacote") Is DBNull.Value, Nothing, DET("Tipo_Pacote"))
                                Pacote.Descricao = If(DET("Descricao") Is DBNull.Value, Nothing, DET("Descricao"))
                                Pacote.Peso = If(DET("Peso") Is DBNull.Value, Nothing, DET("Peso"))
                                Pacote.Comprimento = If(DET("Comprimento") Is DBNull.Value, Nothing, DET("Comprimento"))
                                Pacote.Largura = If(DET("Largura") Is DBNull.Value, Nothing, DET("Largura"))
                                Pacote.Altura = If(DET("Altura") Is DBNull.Value, Nothing, DET("Altura"))
                                Pacote.Preco = If(DET("Preco") Is DBNull.Value, Nothing, DET("Preco"))
                                Pacote.PesoV = If(DET("PesoV") Is DBNull.Value, Nothing, DET("PesoV"))
                                Pacote.Carta_Porte_Ext = If(DET("Carta_Porte_Ext") Is DBNull.Value, Nothing, DET("Carta_Porte_Ext"))

                                ' Inside the With block this adds to CP's own Pacotes collection,
                                ' so packages are attached before the note joins its request.
                                .Pacotes.Add(Pacote)
                            Next

                            ' The note is appended to its request only after all of its packages
                            ' are attached.
                            P.CartasPorte.Add(CP)
                        End With
                    Next
                Next

            End If
        End Using

        ' Returns the mapped requests, or an empty list when the procedure did not return three
        ' tables.
        Return lista

    End Function

    ''' <summary>
    ''' Loads the export requests for one day, using the same three-table shape and row matching as
    ''' the pending-export reader.
    ''' </summary>
    Public Function getPedidosExportacaoHistorico(Dia As Date) As List(Of Classes.PedidoExportacao)
        Dim lista As New List(Of Classes.PedidoExportacao)
        Using ds As New DataSet
            Using cn As New SqlClient.SqlConnection(DALConn.StringCnn)
                cn.Open()
                Using da As New SqlClient.SqlDataAdapter("getPedidosExportacaoHistorico", cn)
                    With da.SelectCommand
                        .CommandType = CommandType.StoredProcedure
                        ' The Date value is passed unchanged; the procedure decides which time
                        ' range counts as that day.
                        .Parameters.AddWithValue("@Dia", Dia)
                    End With
                    da.Fill(ds)
                    cn.Close()
                End Using
            End Using
            ' Three tables are still required, but only the first two are read here.
            If Not ds Is Nothing AndAlso ds.Tables.Count = 3 Then
                lista = getLista(Of Classes.PedidoExportacao)(ds.Tables(0), "")

                For Each P In lista
                    ' Same lowercase text match of note rows to their request as in the
                    ' pending-export reader.
                    For Each D As DataRow In (From rowDet In ds.Tables(1).Rows
                                  Where rowDet("PedidoExportacao").ToString.ToLower = P.PedidoExportacao).ToList

                        ' Maps a subset of the note columns; CobrancaDinheiro, ReferenciaCliente,
                        ' the delivery dates and the carrier ids are not read, so those properties
                        ' keep whatever the new object starts with.
                        Dim CP As New Classes.clsCartas_Porte
                        With CP
                            .ID = IIf(D("ID") Is DBNull.Value, Nothing, D("ID").ToString)
                            .CartaPorte = If(D("CartaPorte") Is DBNull.Value, Nothing, D("CartaPorte"))
                            .Carta_Porte = IIf(D("Carta_Porte") Is DBNull.Value, Nothing, D("Carta_Porte"))
                            .Serie = IIf(D("Serie") Is DBNull.Value, Nothing, D("Serie"))
                            .Utilizador = IIf(D("Utilizador") Is DBNull.Value, Nothing, D("Utilizador"))
                            .Cliente = IIf(D("Cliente") Is DBNull.Value, Nothing, D("Cliente"))
                            .Servico = IIf(D("Servico") Is DBNull.Value, Nothing, D("Servico"))
                            .De = IIf(D("De") Is DBNull.Value, Nothing, D("De"))
                            .NomeRemetente = IIf(D("NomeRemetente") Is DBNull.Value, Nothing, D("NomeRemetente"))
                            .TelefoneRemetente = IIf(D("TelefoneRemetente") Is DBNull.Value, Nothing, D("TelefoneRemetente"))
                            .Morada1Remetente = IIf(D("Morada1Remetente") Is DBNull.Value, Nothing, D("Morada1Remetente"))
                            .Morada2Remetente = IIf(D("Morada2Remetente") Is DBNull.Value, Nothing, D("Morada2Remetente"))
                            .CodigoPostalRemetente = IIf(D("CodigoPostalRemetente") Is DBNull.Value, Nothing, D("CodigoPostalRemetente"))
                            .CidadeRemetente = IIf(D("CidadeRemetente") Is DBNull.Value, Nothing, D("CidadeRemetente"))
                            .PaisRemetente = IIf(D("PaisRemetente") Is DBNull.Value, Nothing, D("PaisRemetente"))
                            .Para = IIf(D("Para") Is DBNull.Value, Nothing, D("Para"))
                            .NomeDestinatario = IIf(D("NomeDestinatario") Is DBNull.Value, Nothing, D("NomeDestinatario"))
                            .TelefoneDestinatario = IIf(D("TelefoneDestinatario") Is DBNull.Value, Nothing, D("TelefoneDestinatario"))
                            .Morada1Destinatario = IIf(D("Morada1Destinatario") Is DBNull.Value, Nothing, D("Morada1Destinatario"))
                            .Morada2Destinatario = IIf(D("Morada2Destinatario") Is DBNull.Value, Nothing, D("Morada2Destinatario"))
                            .CodigoPostalDestinatario = IIf(D("CodigoPostalDestinatario") Is DBNull.Value, Nothing, D("CodigoPostalDestinatario"))
                            .CidadeDestinatario = IIf(D("CidadeDestinatario") Is DBNull.Value, Nothing, D("CidadeDestinatario"))
                            .PaisDestinatario = IIf(D("PaisDestinatario") Is DBNull.Value, Nothing, D("PaisDestinatario"))
                            .Tipo_Destinatario = IIf(D("Tipo_Destinatario") Is DBNull.Value, Nothing, D("Tipo_Destinatario"))
                            .Contra_Reembolso = IIf(D("Contra_Reembolso") Is DBNull.Value, Nothing, D("Contra_Reembolso"))
                            .Valor = IIf(D("Valor") Is DBNull.Value, Nothing, D("Valor"))
                            ' The percentage, money and flag defaults follow the same rules as in
                            ' the pending-export reader.
                            .Contra_Reembolso_Percentagem = IIf(D("Contra_Reembolso_Percentagem") Is DBNull.Value, 0, D("Contra_Reembolso_Percentagem"))
                            .paga_observacoes = IIf(D("paga_observacoes") Is DBNull.Value, Nothing, D("paga_observacoes"))
                            .Empresa_Externa = IIf(D("Empresa_Externa") Is DBNull.Value, Nothing, D("Empresa_Externa"))
                            .Num_Carta_Porte_Ext = IIf(D("Num_Carta_Porte_Ext") Is DBNull.Value, Nothing, D("Num_Carta_Porte_Ext"))
                            .Servico_Ext = IIf(D("Servico_Ext") Is DBNull.Value, Nothing, D("Servico_Ext"))
                            .Total_Pacotes = IIf(D("Total_Pacotes") Is DBNull.Value, Nothing, D("Total_Pacotes"))
                            .Total_Kgs = IIf(D("Total_Kgs") Is DBNull.Value, Nothing, D("Total_Kgs"))
                            .Relacao = IIf(D("Relacao") Is DBNull.Value, Nothing, D("Relacao"))
                            .Taxa_Combustivel = IIf(D("Taxa_Combustivel") Is DBNull.Value, Nothing, D("Taxa_Combustivel"))
                            .Taxa_Combustivel_Desconto = IIf(D("Taxa_Combustivel_Desconto") Is DBNull.Value, 0, D("Taxa_Combustivel_Desconto"))
                            .Total = IIf(D("Total") Is DBNull.Value, Nothing, D("Total"))
                            .Data = IIf(D("Data") Is DBNull.Value, Nothing, D("Data"))
                            .Estado = IIf(D("Estado") Is DBNull.Value, Nothing, D("Estado"))
                            .Tipo = IIf(D("Tipo") Is DBNull.Value, Nothing, D("Tipo"))
                            .validacao = IIf(D("Validacao") Is DBNull.Value, Nothing, D("Validacao"))
                            .Pri_NumDoc = IIf(D("Pri_NumDoc") Is DBNull.Value, Nothing, D("Pri_NumDoc"))
                            .Pri_TipoDoc = IIf(D("Pri_TipoDoc") Is DBNull.Value, Nothing, D("Pri_TipoDoc"))
                            .Pri_Serie = IIf(D("Pri_Serie") Is DBNull.Value, Nothing, D("Pri_Serie"))
                            .Pri_Filial = IIf(D("Pri_Filial") Is DBNull.Value, Nothing, D("Pri_Filial"))
                            .Filial = IIf(D("Filial") Is DBNull.Value, Nothing, D("Filial"))
                            .Tipo_Pacote = IIf(D("Tipo_Pacote") Is DBNull.Value, Nothing, D("Tipo_Pacote"))
                            .Pedido_Documento = IIf(D("Pedido_Documento") Is DBNull.Value, Nothing, D("Pedido_Documento"))
                            .Pedido_Documento_Observacoes = IIf(D("Pedido_Documento_Observacoes") Is DBNull.Value, Nothing, D("Pedido_Documento_Observacoes"))
                            .Forma_Irregular = IIf(D("Forma_Irregular") Is DBNull.Value, False, D("Forma_Irregular"))
                            .Valor_Forma_Irregular = IIf(D("Valor_Forma_Irregular") Is DBNull.Value, 0, D("Valor_Forma_Irregular"))
                            .Seguro = IIf(D("Seguro") Is DBNull.Value, False, D("Seguro"))
                            .Valor_Mercadoria = IIf(D("Valor_Mercadoria") Is DBNull.Value, 0, D("Valor_Mercadoria"))
                            .Seguro_Valor = IIf(D("Seguro_Valor") Is DBNull.Value, 0, D("Seguro_Valor"))
                            .Seguro_Desconto = IIf(D("Seguro_Desconto") Is DBNull.Value, 0, D("Seguro_Desconto"))
                            .USA_EstadoRemetente = IIf(D("USA_EstadoRemetente") Is DBNull.Value, Nothing, D("USA_EstadoRemetente"))
                            .USA_EstadoDestinatario = IIf(D("USA_EstadoDestinatario") Is DBNull.Value, Nothing, D("USA_EstadoDestinatario"))
                            .Recolha_Entrega = IIf(D("Recolha_Entrega") Is DBNull.Value, False, D("Recolha_Entrega"))
                            .Recolha_Pacotes = IIf(D("Recolha_Pacotes") Is DBNull.Value, 0, D("Recolha_Pacotes"))
                            ' As above, these two names fall back to 0 when null.
                            .NomeCliente = IIf(D("NomeCliente") Is DBNull.Value, 0, D("NomeCliente"))
                            .NomeServico = IIf(D("NomeServico") Is DBNull.Value, 0, D("NomeServico"))
                            ' Notes are added without any packages, since this method never reads
                            ' table 2.
                            P.CartasPorte.Add(CP)
                        End With

                    Next
                Next

            End If
        End Using
        ' Returns an empty list when the result shape differs from three tables.
        Return lista

    End Function

    ''' <summary>
    ''' Stores the export errors recorded on the request, keyed by its PedidoExportacao id;
    ''' ErrosExportacao is bound as it stands.
    ''' </summary>
    Public Sub registarPedidosExportacaoErros(umPedido As Classes.PedidoExportacao)
        Using cnt As New SqlConnection(DALConn.StringCnn)
            cnt.Open()

            Using cmd As New SqlCommand("setPedidosExportacaoErros", cnt)
                cmd.CommandType = CommandType.StoredProcedure

                ' Pedido Info
                cmd.Parameters.AddWithValue("@PedidoExportacao", umPedido.PedidoExportacao)
                cmd.Parameters.AddWithValue("@ErrosExportacao", umPedido.ErrosExportacao)

                cmd.ExecuteNonQuery()
                ' The explicit Close only closes the connection earlier; the enclosing Using would
                ' close and dispose it anyway.
                cnt.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Runs the automatic export procedure for the given company value; the whole export logic
    ''' lives in the procedure, and nothing is returned.
    ''' </summary>
    Public Sub ExportacaoAutomatica(Empresa As String)
        Using cnt As New SqlConnection(DALConn.StringCnn)
            cnt.Open()

            Using cmd As New SqlCommand("ExportacaoAutomatica", cnt)
                cmd.CommandType = CommandType.StoredProcedure

                ' Pedido Info
                cmd.Parameters.AddWithValue("@Empresa", Empresa)

                cmd.ExecuteNonQuery()
                cnt.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Runs the split procedure for one request id; like the other writers, it reports nothing back
    ''' and lets any database error propagate.
    ''' </summary>
    Public Sub Separar(Pedido As Long)
        Using cnt As New SqlConnection(DALConn.StringCnn)
            cnt.Open()

            Using cmd As New SqlCommand("SepararPedidoExportacao", cnt)
                cmd.CommandType = CommandType.StoredProcedure

                ' Pedido 
                cmd.Parameters.AddWithValue("@Pedido", Pedido)

                ' Any error raised by the procedure surfaces here as a SqlException after the
                ' Using blocks release the command and connection.
                cmd.ExecuteNonQuery()
                cnt.Close()
            End Using
        End Using
    End Sub

End Class
