' Reads consignment notes (cartas de porte) for the client follow-up view from a stored procedure
' that returns two result sets. It groups them into a list of service entries, each holding its
' notes and each note its packages. Three filter parameters go in, with NULL standing for an
' absent filter. A DataSet is filled, and the connection is closed before any mapping starts. Rows
' of the first table become notes grouped by ServicoNome. Rows of the second table are attached as
' packages to the note whose ID matches their Carta_Porte column.
Imports Classes
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Transportes.Global.Common.TextFormat.clsMoney


Partial Public Class dalCartas_Porte : Inherits dalBase


    ''' <summary>
    ''' An empty or Nothing Cliente and a False Datas each send NULL to the procedure. With Datas
    ''' False, the values passed in Data_Inicio and Data_Fim are ignored entirely. The result is a
    ''' fresh list on every call and is empty unless the DataSet comes back with exactly two tables.
    ''' </summary>
    Public Function Ver_CP_Seguimentos_Cliente(Cliente As String, Datas As Boolean, Data_Inicio As Date, Data_Fim As Date) As List(Of clsServico_Cartas_Porte)

        ' Groups appear in the order their ServicoNome first occurs in the first result set.
        Dim lstServicoCP As New List(Of clsServico_Cartas_Porte)


        Using ds As New DataSet
            Using Sql As New SqlConnection(DALConn.StringCnn)


                ' The connection is opened before Fill, and Fill leaves an already open connection
                ' open, which is why it is closed explicitly further down.
                Sql.Open()

                Using da As New SqlDataAdapter("ver_Cartas_Porte_Seguimento_Cliente", Sql)


                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    ' An empty string and Nothing both reach the procedure as the same NULL value.
                    da.SelectCommand.Parameters.AddWithValue("@Cliente", If(String.IsNullOrEmpty(Cliente), DBNull.Value, Cliente))
                    ' Both date bounds depend on the same flag. Datas False with any Data_Inicio
                    ' still sends NULL for both bounds.
                    da.SelectCommand.Parameters.AddWithValue("@Data_Inicio", If(Datas, Data_Inicio, DBNull.Value))
                    da.SelectCommand.Parameters.AddWithValue("@Data_Fim", If(Datas, Data_Fim, DBNull.Value))

                    ' Each result set of the procedure lands in its own table: notes in Tables(0),
                    ' packages in Tables(1).
                    da.Fill(ds)

                End Using

                Sql.Close()

            End Using


            ' Any other table count skips all mapping, and the method returns the empty list.
            If ds IsNot Nothing AndAlso ds.Tables.Count = 2 Then
                For Each row As DataRow In ds.Tables(0).Rows
                    ' The row is copied into a local so the lambdas below capture this iteration's
                    ' row.
                    Dim line = row

                    'Primeiro ve se já existe
                    Dim servicoCP = lstServicoCP.Where(Function(x) x.Servico = line("ServicoNome")).FirstOrDefault
                    ' The lookup is a linear search through the groups built so far. For example,
                    ' rows with ServicoNome A, B, A give two groups, and A holds two notes.
                    If servicoCP Is Nothing Then
                        servicoCP = New clsServico_Cartas_Porte
                        servicoCP.Servico = line("ServicoNome")
                        lstServicoCP.Add(servicoCP)
                    End If

                    Dim cp As New clsSCartas_Porte

                    ' The note is added to its group before its fields are set. Because the list
                    ' holds the same object, the later assignments show through it.
                    servicoCP.Cartas_Porte.Add(cp)


                    ' A NULL Incidencia counts as False rather than Nothing.
                    cp.Incidencia = If(line("Incidencia") Is DBNull.Value, False, line("Incidencia"))

                    ' The group's Incidencia only ever turns True, never back to False. A group is
                    ' flagged as soon as any one of its notes has an incidence.
                    If cp.Incidencia Then servicoCP.Incidencia = True


                    ' ID is stored as a string because it is the key matched against the
                    ' Carta_Porte column of the package table below. Every column named from here
                    ' on must exist in the result set, otherwise the row indexer throws.
                    cp.ID = IIf(line("ID") Is DBNull.Value, Nothing, line("ID").ToString)
                    ' IIf evaluates both branches, so the column value is read even when it is
                    ' DBNull. Only the returned value depends on the test.
                    cp.Carta_Porte = IIf(line("Carta_Porte") Is DBNull.Value, Nothing, line("Carta_Porte"))
                    cp.Serie = IIf(line("Serie") Is DBNull.Value, Nothing, line("Serie"))
                    cp.Utilizador = IIf(line("Utilizador") Is DBNull.Value, Nothing, line("Utilizador"))
                    cp.Cliente = IIf(line("Cliente") Is DBNull.Value, Nothing, line("Cliente"))
                    cp.Servico = IIf(line("Servico") Is DBNull.Value, Nothing, line("Servico"))
                    cp.De = IIf(line("De") Is DBNull.Value, Nothing, line("De"))
                    cp.NomeRemetente = IIf(line("NomeRemetente") Is DBNull.Value, Nothing, line("NomeRemetente"))
                    cp.TelefoneRemetente = IIf(line("TelefoneRemetente") Is DBNull.Value, Nothing, line("TelefoneRemetente"))
                    cp.Morada1Remetente = IIf(line("Morada1Remetente") Is DBNull.Value, Nothing, line("Morada1Remetente"))
                    cp.Morada2Remetente = IIf(line("Morada2Remetente") Is DBNull.Value, Nothing, line("Morada2Remetente"))
                    cp.CodigoPostalRemetente = IIf(line("CodigoPostalRemetente") Is DBNull.Value, Nothing, line("CodigoPostalRemetente"))
                    cp.CidadeRemetente = IIf(line("CidadeRemetente") Is DBNull.Value, Nothing, line("CidadeRemetente"))
                    cp.PaisRemetente = IIf(line("PaisRemetente") Is DBNull.Value, Nothing, line("PaisRemetente"))
                    cp.USA_EstadoRemetente = IIf(line("USA_EstadoRemetente") Is DBNull.Value, Nothing, line("USA_EstadoRemetente"))
                    cp.Para = IIf(line("Para") Is DBNull.Value, Nothing, line("Para"))
                    cp.NomeDestinatario = IIf(line("NomeDestinatario") Is DBNull.Value, Nothing, line("NomeDestinatario"))
                    cp.TelefoneDestinatario = IIf(line("TelefoneDestinatario") Is DBNull.Value, Nothing, line("TelefoneDestinatario"))
                    cp.Morada1Destinatario = IIf(line("Morada1Destinatario") Is DBNull.Value, Nothing, line("Morada1Destinatario"))
                    cp.Morada2Destinatario = IIf(line("Morada2Destinatario") Is DBNull.Value, Nothing, line("Morada2Destinatario"))
                    cp.CodigoPostalDestinatario = IIf(line("CodigoPostalDestinatario") Is DBNull.Value, Nothing, line("CodigoPostalDestinatario"))
                    cp.CidadeDestinatario = IIf(line("CidadeDestinatario") Is DBNull.Value, Nothing, line("CidadeDestinatario"))
                    cp.PaisDestinatario = IIf(line("PaisDestinatario") Is DBNull.Value, Nothing, line("PaisDestinatario"))
                    cp.USA_EstadoDestinatario = IIf(line("USA_EstadoDestinatario") Is DBNull.Value, Nothing, line("USA_EstadoDestinatario"))
                    cp.Tipo_Destinatario = IIf(line("Tipo_Destinatario") Is DBNull.Value, Nothing, line("Tipo_Destinatario"))
                    cp.Contra_Reembolso = IIf(line("Contra_Reembolso") Is DBNull.Value, Nothing, line("Contra_Reembolso"))
                    cp.Valor = IIf(line("Valor") Is DBNull.Value, Nothing, line("Valor"))
                    cp.Contra_Reembolso_Valor = IIf(line("Contra_Reembolso_Valor") Is DBNull.Value, Nothing, line("Contra_Reembolso_Valor"))
                    cp.Contra_Reembolso_Percentagem = IIf(line("Contra_Reembolso_Percentagem") Is DBNull.Value, Nothing, line("Contra_Reembolso_Percentagem"))
                    cp.paga_observacoes = IIf(line("paga_observacoes") Is DBNull.Value, Nothing, line("paga_observacoes"))
                    cp.Empresa_Externa = IIf(line("Empresa_Externa") Is DBNull.Value, Nothing, line("Empresa_Externa"))
                    cp.Num_Carta_Porte_Ext = IIf(line("Num_Carta_Porte_Ext") Is DBNull.Value, Nothing, line("Num_Carta_Porte_Ext"))
                    cp.Servico_Ext = IIf(line("Servico_Ext") Is DBNull.Value, Nothing, line("Servico_Ext"))
                    cp.Total_Pacotes = IIf(line("Total_Pacotes") Is DBNull.Value, Nothing, line("Total_Pacotes"))
                    cp.Total_Kgs = IIf(line("Total_Kgs") Is DBNull.Value, Nothing, line("Total_Kgs"))
                    cp.Relacao = IIf(line("Relacao") Is DBNull.Value, Nothing, line("Relacao"))
                    cp.Taxa_Combustivel = IIf(line("Taxa_Combustivel") Is DBNull.Value, Nothing, line("Taxa_Combustivel"))
                    cp.Taxa_Combustivel_Desconto = IIf(line("Taxa_Combustivel_Desconto") Is DBNull.Value, Nothing, line("Taxa_Combustivel_Desconto"))
                    cp.Total = IIf(line("Total") Is DBNull.Value, Nothing, line("Total"))
                    cp.Data = IIf(line("Data") Is DBNull.Value, Nothing, line("Data"))
                    cp.Estado = IIf(line("Estado") Is DBNull.Value, Nothing, line("Estado"))
                    cp.Hora_Fecho = IIf(line("Hora_Fecho") Is DBNull.Value, Nothing, line("Hora_Fecho"))
                    cp.validacao = IIf(line("validacao") Is DBNull.Value, Nothing, line("validacao"))
                    cp.Tipo = IIf(line("Tipo") Is DBNull.Value, Nothing, line("Tipo"))
                    cp.Pri_NumDoc = IIf(line("Pri_NumDoc") Is DBNull.Value, Nothing, line("Pri_NumDoc"))
                    cp.Pri_TipoDoc = IIf(line("Pri_TipoDoc") Is DBNull.Value, Nothing, line("Pri_TipoDoc"))
                    cp.Pri_Serie = IIf(line("Pri_Serie") Is DBNull.Value, Nothing, line("Pri_Serie"))
                    cp.Pri_Filial = IIf(line("Pri_Filial") Is DBNull.Value, Nothing, line("Pri_Filial"))
                    cp.Tipo_Pacote = IIf(line("Tipo_Pacote") Is DBNull.Value, Nothing, line("Tipo_Pacote"))
                    cp.Pedido_Documento = IIf(line("Pedido_Documento") Is DBNull.Value, Nothing, line("Pedido_Documento"))
                    cp.Pedido_Documento_Observacoes = IIf(line("Pedido_Documento_Observacoes") Is DBNull.Value, Nothing, line("Pedido_Documento_Observacoes"))
                    cp.Forma_Irregular = IIf(line("Forma_Irregular") Is DBNull.Value, Nothing, line("Forma_Irregular"))
                    cp.Valor_Forma_Irregular = IIf(line("Valor_Forma_Irregular") Is DBNull.Value, Nothing, line("Valor_Forma_Irregular"))
                    cp.Seguro = IIf(line("Seguro") Is DBNull.Value, Nothing, line("Seguro"))
                    cp.Valor_Mercadoria = IIf(line("Valor_Mercadoria") Is DBNull.Value, Nothing, line("Valor_Mercadoria"))
                    cp.Seguro_Valor = IIf(line("Seguro_Valor") Is DBNull.Value, Nothing, line("Seguro_Valor"))
                    cp.Seguro_Desconto = IIf(line("Seguro_Desconto") Is DBNull.Value, Nothing, line("Seguro_Desconto"))
                    cp.Recolha_Entrega = IIf(line("Recolha_Entrega") Is DBNull.Value, Nothing, line("Recolha_Entrega"))
                    cp.Recolha_Pacotes = IIf(line("Recolha_Pacotes") Is DBNull.Value, Nothing, line("Recolha_Pacotes"))
                    cp.Seguimento_Observacoes = IIf(line("Seguimento_Observacoes") Is DBNull.Value, Nothing, line("Seguimento_Observacoes"))
                    ' Unlike most fields, a NULL Erro_Faturacao becomes False instead of Nothing.
                    cp.Erro_Faturacao = IIf(line("Erro_Faturacao") Is DBNull.Value, False, line("Erro_Faturacao"))
                    cp.ReferenciaCliente = IIf(line("ReferenciaCliente") Is DBNull.Value, Nothing, line("ReferenciaCliente"))
                    ' AcompanhamentoManual and Recolhida also default to False when NULL, using
                    ' the short-circuiting If operator.
                    cp.AcompanhamentoManual = If(line("AcompanhamentoManual") Is DBNull.Value, False, line("AcompanhamentoManual"))
                    cp.Recolhida = If(line("Recolhida") Is DBNull.Value, False, line("Recolhida"))
                    cp.CartaPorte = If(line("CartaPorte") Is DBNull.Value, Nothing, line("CartaPorte"))
                    cp.TrackingURL = If(line("TrackingURL") Is DBNull.Value, Nothing, line("TrackingURL"))
                    ' The mapping of the note ends here. Everything after this point concerns its
                    ' packages.
                    cp.EnvioUrgente = IIf(line("EnvioUrgente") Is DBNull.Value, Nothing, line("EnvioUrgente"))

                    ' A new list is created for every note, so a note with no matching package
                    ' rows ends with an empty list rather than Nothing. The filter that follows
                    ' scans the whole package table once per note. Work therefore grows with the
                    ' row count of the first table times that of the second.
                    cp.Pacotes = New List(Of clsCP_Pacotes)

                    'Vai buscar os pacotes
                    For Each row2 In ds.Tables(1).AsEnumerable.Where(Function(l) l("Carta_Porte") = cp.ID).ToArray
                        ' The package row is copied into a local in the same way as the note row
                        ' above. Package fields keep Nothing for NULL columns, with no False
                        ' defaults.
                        Dim line2 = row2

                        Dim pct As New clsCP_Pacotes
                        pct.Id_Pacote = If(line2("Id_Pacote") Is DBNull.Value, Nothing, line2("Id_Pacote"))
                        pct.Tipo_Pacote = If(line2("Tipo_Pacote") Is DBNull.Value, Nothing, line2("Tipo_Pacote"))
                        pct.Descricao = If(line2("Descricao") Is DBNull.Value, Nothing, line2("Descricao"))
                        pct.Peso = If(line2("Peso") Is DBNull.Value, Nothing, line2("Peso"))
                        pct.Comprimento = If(line2("Comprimento") Is DBNull.Value, Nothing, line2("Comprimento"))
                        pct.Largura = If(line2("Largura") Is DBNull.Value, Nothing, line2("Largura"))
                        pct.Altura = If(line2("Altura") Is DBNull.Value, Nothing, line2("Altura"))
                        pct.Preco = If(line2("Preco") Is DBNull.Value, Nothing, line2("Preco"))
                        pct.PesoV = If(line2("PesoV") Is DBNull.Value, Nothing, line2("PesoV"))
                        pct.Carta_Porte_Ext = If(line2("Carta_Porte_Ext") Is DBNull.Value, Nothing, line2("Carta_Porte_Ext"))
                        pct.Estado = If(line2("Estado") Is DBNull.Value, Nothing, line2("Estado"))

                        ' Packages keep the row order of the second result set as they are
                        ' filtered into each note.
                        cp.Pacotes.Add(pct)

                    Next
                Next

            End If

        End Using

        ' The returned groups keep the order described at their declaration, and the notes and
        ' packages inside them keep row order.
        Return lstServicoCP

    End Function

End Class
