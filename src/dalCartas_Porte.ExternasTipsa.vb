Imports System.Data.SqlClient
Imports Transportes.Global.Common.TextFormat
Imports Classes


Partial Public Class dalCartas_Porte
    Inherits dalBase

    ''' <summary>
    ''' Returns one record per row of the first result set, each with its line items from the
    ''' second, in the order the procedure returns them. An empty result gives an empty list, never
    ''' Nothing.
    ''' </summary>
    Function Lista_Cartas_Porte_N_Ext_Tipsa(ByVal Empresa As String, ByVal Cartas_Porte As List(Of String)) As List(Of clsCarta_Porte_Cliente)
        ' The list is created before any query, so every path out of the method returns this same
        ' object, including an unexpected number of result sets; records are appended in the order
        ' of the first result set, and line items are attached only after all records exist.
        Dim oLista As List(Of clsCarta_Porte_Cliente) = New List(Of clsCarta_Porte_Cliente)

        ' Fill copies all rows into the DataSet, so the rows are read after the connection has
        ' closed.
        Using ds As New DataSet
            ' A new connection is opened for each call and disposed at End Using even when Fill
            ' throws, so an exception leaves no open connection behind.
            Using cnn As New SqlConnection(StringCnn)
                ' Because the connection is already open when Fill runs, Fill leaves it open and
                ' the Using block closes it; had it been closed, Fill would have opened and closed
                ' it by itself.
                cnn.Open()
                ' The first constructor argument is the procedure name, which is run as a stored
                ' procedure call only because of the CommandType set on the next line; without it
                ' the name would be sent as plain SQL text.
                Using da As New SqlDataAdapter("Ver_Cartas_Porte_N_Ext_TIPSA", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    ' AddWithValue infers the parameter's SQL type from the .NET value, so a
                    ' String here is sent as nvarchar.
                    da.SelectCommand.Parameters.AddWithValue("@Empresa", Empresa)
                    ' Builds the waybill list as XML. For example, {"A1","B2"} gives
                    ' <CARTASPORTE><CARTAPORTE>A1</CARTAPORTE><CARTAPORTE>B2</CARTAPORTE></CARTASPORTE>.
                    ' An empty list still sends one empty CARTAPORTE element, and a Nothing list
                    ' throws here.
                    da.SelectCommand.Parameters.AddWithValue("@CartasPorte", "<CARTASPORTE><CARTAPORTE>" & String.Join("</CARTAPORTE><CARTAPORTE>", Cartas_Porte.ToArray) & "</CARTAPORTE></CARTASPORTE>")
                    ' Fill runs the procedure and creates one DataTable per result set in the
                    ' order they arrive, named Table, Table1 and so on, which is why the code
                    ' below reaches them by the indexes 0 and 1.
                    da.Fill(ds)
                End Using
                ' Closing here only ends the connection before End Using would; the filled DataSet
                ' no longer needs it.
                cnn.Close()
            End Using
            If Not ds Is Nothing Then
                ' The procedure must return exactly two result sets, headers first and lines
                ' second. Any other count yields an empty list without an error.
                If ds.Tables.Count = 2 Then
                    ' Each header row becomes exactly one record, with nothing skipped or merged,
                    ' so duplicate rows from the procedure produce duplicate records.
                    For Each row As DataRow In ds.Tables(0).Rows
                        Dim oCarta_Porte_Cliente As clsCarta_Porte_Cliente = New clsCarta_Porte_Cliente
                        With oCarta_Porte_Cliente
                            ' Only ID is turned into a string with ToString, and that string is
                            ' later pasted into the filter on the line-item table, so a header
                            ' with ID 17 is matched against lines whose ID_Carta_Porte equals
                            ' '17'.
                            .ID = If(row("ID") Is DBNull.Value, Nothing, row("ID").ToString)
                            ' Nothing is assigned to an Object-typed expression, so a value-type
                            ' property receives its type's default rather than a null.
                            .Carta_Porte = If(row("Carta_Porte") Is DBNull.Value, Nothing, row("Carta_Porte"))
                            ' Like Carta_Porte, every column below is read by name and assigned as
                            ' Object, so any conversion to the property's type happens at run
                            ' time; a value that cannot be converted throws and ends the whole
                            ' call, not just this record.
                            .Serie = If(row("Serie") Is DBNull.Value, Nothing, row("Serie"))
                            .Utilizador = If(row("Utilizador") Is DBNull.Value, Nothing, row("Utilizador"))
                            .Cliente = If(row("Cliente") Is DBNull.Value, Nothing, row("Cliente"))
                            .Servico = If(row("Servico") Is DBNull.Value, Nothing, row("Servico"))
                            .De = If(row("De") Is DBNull.Value, Nothing, row("De"))
                            .NomeRemetente = If(row("NomeRemetente") Is DBNull.Value, Nothing, row("NomeRemetente"))
                            .TelefoneRemetente = If(row("TelefoneRemetente") Is DBNull.Value, Nothing, row("TelefoneRemetente"))
                            .Morada1Remetente = If(row("Morada1Remetente") Is DBNull.Value, Nothing, row("Morada1Remetente"))
                            .Morada2Remetente = If(row("Morada2Remetente") Is DBNull.Value, Nothing, row("Morada2Remetente"))
                            .CodigoPostalRemetente = If(row("CodigoPostalRemetente") Is DBNull.Value, Nothing, row("CodigoPostalRemetente"))
                            .CidadeRemetente = If(row("CidadeRemetente") Is DBNull.Value, Nothing, row("CidadeRemetente"))
                            .PaisRemetente = If(row("PaisRemetente") Is DBNull.Value, Nothing, row("PaisRemetente"))
                            .USA_EstadoRemetente = If(row("USA_EstadoRemetente") Is DBNull.Value, Nothing, row("USA_EstadoRemetente"))
                            .Para = If(row("Para") Is DBNull.Value, Nothing, row("Para"))
                            .NomeDestinatario = If(row("NomeDestinatario") Is DBNull.Value, Nothing, row("NomeDestinatario"))
                            .TelefoneDestinatario = If(row("TelefoneDestinatario") Is DBNull.Value, Nothing, row("TelefoneDestinatario"))
                            .Morada1Destinatario = If(row("Morada1Destinatario") Is DBNull.Value, Nothing, row("Morada1Destinatario"))
                            .Morada2Destinatario = If(row("Morada2Destinatario") Is DBNull.Value, Nothing, row("Morada2Destinatario"))
                            .CodigoPostalDestinatario = If(row("CodigoPostalDestinatario") Is DBNull.Value, Nothing, row("CodigoPostalDestinatario"))
                            .CidadeDestinatario = If(row("CidadeDestinatario") Is DBNull.Value, Nothing, row("CidadeDestinatario"))
                            .PaisDestinatario = If(row("PaisDestinatario") Is DBNull.Value, Nothing, row("PaisDestinatario"))
                            .USA_EstadoDestinatario = If(row("USA_EstadoDestinatario") Is DBNull.Value, Nothing, row("USA_EstadoDestinatario"))
                            .Tipo_Destinatario = If(row("Tipo_Destinatario") Is DBNull.Value, Nothing, row("Tipo_Destinatario"))
                            .Contra_Reembolso = If(row("Contra_Reembolso") Is DBNull.Value, Nothing, row("Contra_Reembolso"))
                            .Valor = If(row("Valor") Is DBNull.Value, Nothing, row("Valor"))
                            .Contra_Reembolso_Valor = If(row("Contra_Reembolso_Valor") Is DBNull.Value, Nothing, row("Contra_Reembolso_Valor"))
                            .Contra_Reembolso_Percentagem = If(row("Contra_Reembolso_Percentagem") Is DBNull.Value, Nothing, row("Contra_Reembolso_Percentagem"))
                            .paga_observacoes = If(row("paga_observacoes") Is DBNull.Value, Nothing, row("paga_observacoes"))
                            .Empresa_Externa = If(row("Empresa_Externa") Is DBNull.Value, Nothing, row("Empresa_Externa"))
                            .Num_Carta_Porte_Ext = If(row("Num_Carta_Porte_Ext") Is DBNull.Value, Nothing, row("Num_Carta_Porte_Ext"))
                            .Servico_Ext = If(row("Servico_Ext") Is DBNull.Value, Nothing, row("Servico_Ext"))
                            .Total_Pacotes = If(row("Total_Pacotes") Is DBNull.Value, Nothing, row("Total_Pacotes"))
                            .Total_Kgs = If(row("Total_Kgs") Is DBNull.Value, Nothing, row("Total_Kgs"))
                            .Relacao = If(row("Relacao") Is DBNull.Value, Nothing, row("Relacao"))
                            .Taxa_Combustivel = If(row("Taxa_Combustivel") Is DBNull.Value, Nothing, row("Taxa_Combustivel"))
                            .Taxa_Combustivel_Desconto = If(row("Taxa_Combustivel_Desconto") Is DBNull.Value, Nothing, row("Taxa_Combustivel_Desconto"))
                            .Total = If(row("Total") Is DBNull.Value, Nothing, row("Total"))
                            .Data = If(row("Data") Is DBNull.Value, Nothing, row("Data"))
                            .Estado = If(row("Estado") Is DBNull.Value, Nothing, row("Estado"))
                            .Hora_Fecho = If(row("Hora_Fecho") Is DBNull.Value, Nothing, row("Hora_Fecho"))
                            .validacao = If(row("validacao") Is DBNull.Value, Nothing, row("validacao"))
                            .Tipo = If(row("Tipo") Is DBNull.Value, Nothing, row("Tipo"))
                            .Pri_NumDoc = If(row("Pri_NumDoc") Is DBNull.Value, Nothing, row("Pri_NumDoc"))
                            .Pri_TipoDoc = If(row("Pri_TipoDoc") Is DBNull.Value, Nothing, row("Pri_TipoDoc"))
                            .Pri_Serie = If(row("Pri_Serie") Is DBNull.Value, Nothing, row("Pri_Serie"))
                            .Pri_Filial = If(row("Pri_Filial") Is DBNull.Value, Nothing, row("Pri_Filial"))
                            .Tipo_Pacote = If(row("Tipo_Pacote") Is DBNull.Value, Nothing, row("Tipo_Pacote"))
                            .Pedido_Documento = If(row("Pedido_Documento") Is DBNull.Value, Nothing, row("Pedido_Documento"))
                            .Pedido_Documento_Observacoes = If(row("Pedido_Documento_Observacoes") Is DBNull.Value, Nothing, row("Pedido_Documento_Observacoes"))
                            .Forma_Irregular = If(row("Forma_Irregular") Is DBNull.Value, Nothing, row("Forma_Irregular"))
                            .Valor_Forma_Irregular = If(row("Valor_Forma_Irregular") Is DBNull.Value, Nothing, row("Valor_Forma_Irregular"))
                            .Seguro = If(row("Seguro") Is DBNull.Value, Nothing, row("Seguro"))
                            .Valor_Mercadoria = If(row("Valor_Mercadoria") Is DBNull.Value, Nothing, row("Valor_Mercadoria"))
                            .Seguro_Valor = If(row("Seguro_Valor") Is DBNull.Value, Nothing, row("Seguro_Valor"))
                            .Seguro_Desconto = If(row("Seguro_Desconto") Is DBNull.Value, Nothing, row("Seguro_Desconto"))
                            .Recolha_Entrega = If(row("Recolha_Entrega") Is DBNull.Value, Nothing, row("Recolha_Entrega"))
                            .Recolha_Pacotes = If(row("Recolha_Pacotes") Is DBNull.Value, Nothing, row("Recolha_Pacotes"))
                            .Cliente_Nome = If(row("Cliente_Nome") Is DBNull.Value, Nothing, row("Cliente_Nome"))
                            ' From here the column names differ from the property names:
                            ' Conta_Faturacao, Desconto_Seguro_Nacional/Internacional and Pais
                            ' feed the Cliente_* properties. Renaming a column in the procedure
                            ' breaks these lookups with an ArgumentException.
                            .Cliente_Conta_Faturacao = If(row("Conta_Faturacao") Is DBNull.Value, Nothing, row("Conta_Faturacao"))
                            .Cliente_Seguro_Nacional = If(row("Desconto_Seguro_Nacional") Is DBNull.Value, Nothing, row("Desconto_Seguro_Nacional"))
                            .Cliente_Seguro_Internacional = If(row("Desconto_Seguro_Internacional") Is DBNull.Value, Nothing, row("Desconto_Seguro_Internacional"))
                            ' IIf evaluates both branches. This works only because reading a
                            ' DBNull cell does not throw.
                            .ReferenciaCliente = IIf(row("ReferenciaCliente") Is DBNull.Value, Nothing, row("ReferenciaCliente"))
                            .Cliente_Pais = IIf(row("Pais") Is DBNull.Value, Nothing, row("Pais"))
                            ' The three manual prices default to 0 instead of Nothing, so a
                            ' missing price reads as zero.
                            .PrecoManual = IIf(row("PrecoManual") Is DBNull.Value, 0, row("PrecoManual"))
                            ' The default 0 is an Integer and reaches the property through the
                            ' same run-time conversion, so for a Decimal or Double property a null
                            ' price becomes 0 of that type.
                            .PrecoManualFornecedor = IIf(row("PrecoManualFornecedor") Is DBNull.Value, 0, row("PrecoManualFornecedor"))
                            ' Unlike the two lines above, this one uses the short-circuiting If
                            ' operator, which evaluates only the chosen branch; for a null cell
                            ' the result is the same 0.
                            .PrecoManualTaxaCombustivel = If(row("PrecoManualTaxaCombustivel") Is DBNull.Value, 0, row("PrecoManualTaxaCombustivel"))
                            ' CodigoAT and CentroCustos are passed through NullValueString from
                            ' the imported TextFormat module instead of the inline DBNull test
                            ' used for the other columns.
                            .CodigoAT = NullValueString(row("CodigoAT"))
                            .CentroCustos = NullValueString(row("CentroCustos"))

                            ' The record is added while still inside the With block, so every
                            ' record, including one with no ID, ends up in the list.
                            oLista.Add(oCarta_Porte_Cliente)
                        End With
                    Next
                    ' Linhas Carta Porte
                    If ds.Tables(1).Rows.Count > 0 Then
                        ' Line items are attached only when the second result set has at least one
                        ' row; if it is empty, Linhas_Carta_Porte is not assigned here for any
                        ' record.
                        oLista.ForEach(Sub(c)
                                           ' DataTable.Select scans the whole line-item table once
                                           ' per record, so the cost grows with headers times
                                           ' lines; it returns an empty array, not Nothing, when
                                           ' no line matches. For example, with IDs "5" and "9"
                                           ' and lines only for 5, record 5 gets its rows and
                                           ' record 9 gets an empty array.
                                           c.Linhas_Carta_Porte = ds.Tables(1).Select("ID_Carta_Porte = '" & c.ID & "'")
                                       End Sub)
                    End If
                End If
            End If
        End Using

        ' The returned records hold DataRow objects taken from the second table, so callers read
        ' line items through DataRow column names rather than typed properties.
        Return oLista
    End Function

End Class
