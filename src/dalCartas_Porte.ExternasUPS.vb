' Fetches a batch of consignment notes and their lines from the database through the stored
' procedure Ver_Cartas_Porte_N_Ext_UPS. Each input code is split into a series and a number and
' packed into one XML parameter. The procedure is expected to return two result sets. Rows of the
' first become clsCarta_Porte_Cliente objects. Rows of the second are attached to each object by
' matching ID_Carta_Porte against the object's ID.
Imports System.Data.SqlClient
Imports Classes

Partial Public Class dalCartas_Porte
    Inherits dalBase


#Region "Function"

    ''' <summary>
    ''' Each entry in Cartas_Porte must be at least 8 characters long: the first 3 become the
    ''' series, the next 5 the number, and any further characters are ignored. A shorter entry makes
    ''' Substring throw ArgumentOutOfRangeException before the database is called.
    ''' </summary>
    Public Function Lista_Cartas_Porte_N_Ext_UPS(Cartas_Porte As List(Of String)) As List(Of clsCarta_Porte_Cliente)
        ' Result list, filled in the row order of the first result set; it stays empty when the
        ' procedure does not return exactly two tables.
        Dim d As New List(Of clsCarta_Porte_Cliente)

        Using dsCartas_Porte As New DataSet
            ' The connection is opened explicitly, so Fill leaves it open; the Using block closes
            ' it as soon as the DataSet is filled, and all later mapping works on the disconnected
            ' DataSet.
            Using cn As New SqlClient.SqlConnection(StringCnn)
                cn.Open()

                Using dtaCartas_Porte As New SqlClient.SqlDataAdapter("Ver_Cartas_Porte_N_Ext_UPS", cn)
                    dtaCartas_Porte.SelectCommand.CommandType = CommandType.StoredProcedure

                    ' Builds the XML that the procedure parses; for example "ABC12345" becomes
                    ' <CARTAPORTE><SERIE>ABC</SERIE><NUMERO>12345</NUMERO></CARTAPORTE> inside the
                    ' <CARTASPORTE> root. The join places the separator only between items, and
                    ' the fixed prefix and suffix open the first element and close the last. An
                    ' empty input list therefore still yields one empty <CARTAPORTE></CARTAPORTE>
                    ' element.
                    dtaCartas_Porte.SelectCommand.Parameters.AddWithValue("@CartasPorte", "<CARTASPORTE><CARTAPORTE>" + String.Join("</CARTAPORTE><CARTAPORTE>", Cartas_Porte.Select(Function(x) New String(String.Format("<SERIE>{0}</SERIE><NUMERO>{1}</NUMERO>", x.Substring(0, 3), x.Substring(3, 5)))).ToArray()) + "</CARTAPORTE></CARTASPORTE>")
                    ' Fill adds one DataTable per result set, in the order the procedure returns
                    ' them. Tables(0) is read as the notes and Tables(1) as their lines.
                    dtaCartas_Porte.Fill(dsCartas_Porte)

                End Using
            End Using

            If Not dsCartas_Porte Is Nothing Then
                ' Mapping happens only when exactly two result sets come back; any other count
                ' returns an empty list without raising an error.
                If dsCartas_Porte.Tables.Count = 2 Then
                    ' Each row of the first result set yields one object. A column missing from
                    ' the result set makes the row indexer throw, so these column names must stay
                    ' in step with the procedure.
                    For Each rowCartaPorte As DataRow In dsCartas_Porte.Tables(0).Rows
                        Dim c As New clsCarta_Porte_Cliente
                        ' ID is turned into a string here because it is later spliced as a quoted
                        ' literal into the DataTable.Select filter that links lines to this note.
                        c.ID = IIf(rowCartaPorte("ID") Is DBNull.Value, Nothing, rowCartaPorte("ID").ToString())
                        ' IIf evaluates both branches, so every column is read even when it holds
                        ' DBNull. A DBNull becomes Nothing, which a value-typed property receives
                        ' as that type's default.
                        c.Carta_Porte = IIf(rowCartaPorte("Carta_Porte") Is DBNull.Value, Nothing, rowCartaPorte("Carta_Porte"))
                        c.Serie = IIf(rowCartaPorte("Serie") Is DBNull.Value, Nothing, rowCartaPorte("Serie"))
                        c.Utilizador = IIf(rowCartaPorte("Utilizador") Is DBNull.Value, Nothing, rowCartaPorte("Utilizador"))

                        ' 1.8 Cliente
                        c.Cliente = IIf(rowCartaPorte("Cliente") Is DBNull.Value, Nothing, rowCartaPorte("Cliente"))
                        ' Every field below follows the same rule: a DBNull column maps to
                        ' Nothing, and any other value is assigned as returned.
                        c.Servico = IIf(rowCartaPorte("Servico") Is DBNull.Value, Nothing, rowCartaPorte("Servico"))

                        ' 2. Remetente
                        c.De = IIf(rowCartaPorte("De") Is DBNull.Value, Nothing, rowCartaPorte("De"))
                        c.NomeRemetente = IIf(rowCartaPorte("NomeRemetente") Is DBNull.Value, Nothing, rowCartaPorte("NomeRemetente"))
                        c.TelefoneRemetente = IIf(rowCartaPorte("TelefoneRemetente") Is DBNull.Value, Nothing, rowCartaPorte("TelefoneRemetente"))
                        c.Morada1Remetente = IIf(rowCartaPorte("Morada1Remetente") Is DBNull.Value, Nothing, rowCartaPorte("Morada1Remetente"))
                        c.Morada2Remetente = IIf(rowCartaPorte("Morada2Remetente") Is DBNull.Value, Nothing, rowCartaPorte("Morada2Remetente"))
                        c.CodigoPostalRemetente = IIf(rowCartaPorte("CodigoPostalRemetente") Is DBNull.Value, Nothing, rowCartaPorte("CodigoPostalRemetente"))
                        c.CidadeRemetente = IIf(rowCartaPorte("CidadeRemetente") Is DBNull.Value, Nothing, rowCartaPorte("CidadeRemetente"))
                        c.PaisRemetente = IIf(rowCartaPorte("PaisRemetente") Is DBNull.Value, Nothing, rowCartaPorte("PaisRemetente"))
                        c.USA_EstadoRemetente = IIf(rowCartaPorte("USA_EstadoRemetente") Is DBNull.Value, Nothing, rowCartaPorte("USA_EstadoRemetente"))

                        ' 3. Destinatario
                        c.Para = IIf(rowCartaPorte("Para") Is DBNull.Value, Nothing, rowCartaPorte("Para"))
                        c.NomeDestinatario = IIf(rowCartaPorte("NomeDestinatario") Is DBNull.Value, Nothing, rowCartaPorte("NomeDestinatario"))
                        c.TelefoneDestinatario = IIf(rowCartaPorte("TelefoneDestinatario") Is DBNull.Value, Nothing, rowCartaPorte("TelefoneDestinatario"))
                        c.Morada1Destinatario = IIf(rowCartaPorte("Morada1Destinatario") Is DBNull.Value, Nothing, rowCartaPorte("Morada1Destinatario"))
                        c.Morada2Destinatario = IIf(rowCartaPorte("Morada2Destinatario") Is DBNull.Value, Nothing, rowCartaPorte("Morada2Destinatario"))
                        c.CodigoPostalDestinatario = IIf(rowCartaPorte("CodigoPostalDestinatario") Is DBNull.Value, Nothing, rowCartaPorte("CodigoPostalDestinatario"))
                        c.CidadeDestinatario = IIf(rowCartaPorte("CidadeDestinatario") Is DBNull.Value, Nothing, rowCartaPorte("CidadeDestinatario"))
                        c.PaisDestinatario = IIf(rowCartaPorte("PaisDestinatario") Is DBNull.Value, Nothing, rowCartaPorte("PaisDestinatario"))
                        c.USA_EstadoDestinatario = IIf(rowCartaPorte("USA_EstadoDestinatario") Is DBNull.Value, Nothing, rowCartaPorte("USA_EstadoDestinatario"))
                        c.Tipo_Destinatario = IIf(rowCartaPorte("Tipo_Destinatario") Is DBNull.Value, Nothing, rowCartaPorte("Tipo_Destinatario"))

                        ' 4A. Pagamento
                        c.Contra_Reembolso = IIf(rowCartaPorte("Contra_Reembolso") Is DBNull.Value, Nothing, rowCartaPorte("Contra_Reembolso"))
                        ' Payment amounts come through as returned, and no rounding or conversion
                        ' happens here, so a null amount ends up as Nothing or the property's
                        ' default.
                        c.Valor = IIf(rowCartaPorte("Valor") Is DBNull.Value, Nothing, rowCartaPorte("Valor"))
                        c.Contra_Reembolso_Valor = IIf(rowCartaPorte("Contra_Reembolso_Valor") Is DBNull.Value, Nothing, rowCartaPorte("Contra_Reembolso_Valor"))
                        c.Contra_Reembolso_Percentagem = IIf(rowCartaPorte("Contra_Reembolso_Percentagem") Is DBNull.Value, Nothing, rowCartaPorte("Contra_Reembolso_Percentagem"))
                        c.paga_observacoes = IIf(rowCartaPorte("paga_observacoes") Is DBNull.Value, Nothing, rowCartaPorte("paga_observacoes"))

                        ' 4B. Terceiro
                        c.Empresa_Externa = IIf(rowCartaPorte("Empresa_Externa") Is DBNull.Value, Nothing, rowCartaPorte("Empresa_Externa"))
                        ' External-carrier fields are copied without checks; an unfilled external
                        ' number simply arrives as Nothing.
                        c.Num_Carta_Porte_Ext = IIf(rowCartaPorte("Num_Carta_Porte_Ext") Is DBNull.Value, Nothing, rowCartaPorte("Num_Carta_Porte_Ext"))
                        c.Servico_Ext = IIf(rowCartaPorte("Servico_Ext") Is DBNull.Value, Nothing, rowCartaPorte("Servico_Ext"))

                        ' 5. Dados Transporte
                        c.Total_Pacotes = IIf(rowCartaPorte("Total_Pacotes") Is DBNull.Value, Nothing, rowCartaPorte("Total_Pacotes"))
                        ' Transport totals are copied as stored, not recalculated from the lines
                        ' attached further down.
                        c.Total_Kgs = IIf(rowCartaPorte("Total_Kgs") Is DBNull.Value, Nothing, rowCartaPorte("Total_Kgs"))
                        c.Relacao = IIf(rowCartaPorte("Relacao") Is DBNull.Value, Nothing, rowCartaPorte("Relacao"))
                        c.Taxa_Combustivel = IIf(rowCartaPorte("Taxa_Combustivel") Is DBNull.Value, Nothing, rowCartaPorte("Taxa_Combustivel"))
                        c.Taxa_Combustivel_Desconto = IIf(rowCartaPorte("Taxa_Combustivel_Desconto") Is DBNull.Value, Nothing, rowCartaPorte("Taxa_Combustivel_Desconto"))
                        c.Total = IIf(rowCartaPorte("Total") Is DBNull.Value, Nothing, rowCartaPorte("Total"))

                        ' 6. Estado
                        c.Data = IIf(rowCartaPorte("Data") Is DBNull.Value, Nothing, rowCartaPorte("Data"))
                        c.Estado = IIf(rowCartaPorte("Estado") Is DBNull.Value, Nothing, rowCartaPorte("Estado"))
                        c.Hora_Fecho = IIf(rowCartaPorte("Hora_Fecho") Is DBNull.Value, Nothing, rowCartaPorte("Hora_Fecho"))
                        c.validacao = IIf(rowCartaPorte("validacao") Is DBNull.Value, Nothing, rowCartaPorte("validacao"))
                        c.Tipo = IIf(rowCartaPorte("Tipo") Is DBNull.Value, Nothing, rowCartaPorte("Tipo"))
                        c.Pri_NumDoc = IIf(rowCartaPorte("Pri_NumDoc") Is DBNull.Value, Nothing, rowCartaPorte("Pri_NumDoc"))
                        c.Pri_TipoDoc = IIf(rowCartaPorte("Pri_TipoDoc") Is DBNull.Value, Nothing, rowCartaPorte("Pri_TipoDoc"))
                        c.Pri_Serie = IIf(rowCartaPorte("Pri_Serie") Is DBNull.Value, Nothing, rowCartaPorte("Pri_Serie"))
                        c.Pri_Filial = IIf(rowCartaPorte("Pri_Filial") Is DBNull.Value, Nothing, rowCartaPorte("Pri_Filial"))
                        c.Tipo_Pacote = IIf(rowCartaPorte("Tipo_Pacote") Is DBNull.Value, Nothing, rowCartaPorte("Tipo_Pacote"))
                        c.Pedido_Documento = IIf(rowCartaPorte("Pedido_Documento") Is DBNull.Value, Nothing, rowCartaPorte("Pedido_Documento"))
                        c.Pedido_Documento_Observacoes = IIf(rowCartaPorte("Pedido_Documento_Observacoes") Is DBNull.Value, Nothing, rowCartaPorte("Pedido_Documento_Observacoes"))
                        c.Forma_Irregular = IIf(rowCartaPorte("Forma_Irregular") Is DBNull.Value, Nothing, rowCartaPorte("Forma_Irregular"))
                        c.Valor_Forma_Irregular = IIf(rowCartaPorte("Valor_Forma_Irregular") Is DBNull.Value, Nothing, rowCartaPorte("Valor_Forma_Irregular"))
                        ' Insurance fields are copied as stored.
                        c.Seguro = IIf(rowCartaPorte("Seguro") Is DBNull.Value, Nothing, rowCartaPorte("Seguro"))
                        c.Valor_Mercadoria = IIf(rowCartaPorte("Valor_Mercadoria") Is DBNull.Value, Nothing, rowCartaPorte("Valor_Mercadoria"))
                        c.Seguro_Valor = IIf(rowCartaPorte("Seguro_Valor") Is DBNull.Value, Nothing, rowCartaPorte("Seguro_Valor"))
                        c.Seguro_Desconto = IIf(rowCartaPorte("Seguro_Desconto") Is DBNull.Value, Nothing, rowCartaPorte("Seguro_Desconto"))
                        c.Recolha_Entrega = IIf(rowCartaPorte("Recolha_Entrega") Is DBNull.Value, Nothing, rowCartaPorte("Recolha_Entrega"))
                        c.Recolha_Pacotes = IIf(rowCartaPorte("Recolha_Pacotes") Is DBNull.Value, Nothing, rowCartaPorte("Recolha_Pacotes"))

                        ' From here some property names differ from their column names (for
                        ' example Conta_Faturacao feeds Cliente_Conta_Faturacao), so renaming
                        ' either side must update this mapping.
                        c.Cliente_Nome = IIf(rowCartaPorte("Cliente_Nome") Is DBNull.Value, Nothing, rowCartaPorte("Cliente_Nome"))
                        c.Cliente_Conta_Faturacao = IIf(rowCartaPorte("Conta_Faturacao") Is DBNull.Value, Nothing, rowCartaPorte("Conta_Faturacao"))
                        c.Cliente_Seguro_Nacional = IIf(rowCartaPorte("Desconto_Seguro_Nacional") Is DBNull.Value, Nothing, rowCartaPorte("Desconto_Seguro_Nacional"))
                        c.Cliente_Seguro_Internacional = IIf(rowCartaPorte("Desconto_Seguro_Internacional") Is DBNull.Value, Nothing, rowCartaPorte("Desconto_Seguro_Internacional"))
                        c.ReferenciaCliente = IIf(rowCartaPorte("ReferenciaCliente") Is DBNull.Value, Nothing, rowCartaPorte("ReferenciaCliente"))
                        ' The If operator replaces IIf from here on and evaluates only the branch
                        ' it picks.
                        c.Cliente_Pais = If(rowCartaPorte("Pais") Is DBNull.Value, Nothing, rowCartaPorte("Pais"))
                        ' Unlike the earlier fields, the manual price fields default to 0 rather
                        ' than Nothing when the column is DBNull.
                        c.PrecoManual = If(rowCartaPorte("PrecoManual") Is DBNull.Value, 0, rowCartaPorte("PrecoManual"))
                        c.PrecoManualFornecedor = If(rowCartaPorte("PrecoManualFornecedor") Is DBNull.Value, 0, rowCartaPorte("PrecoManualFornecedor"))
                        c.PrecoManualTaxaCombustivel = If(rowCartaPorte("PrecoManualTaxaCombustivel") Is DBNull.Value, 0, rowCartaPorte("PrecoManualTaxaCombustivel"))
                        ' The last three columns go through the NullValueString and NullValue
                        ' helpers instead of an inline DBNull test.
                        c.CodigoAT = NullValueString(rowCartaPorte("CodigoAT"))
                        c.CentroCustos = NullValueString(rowCartaPorte("CentroCustos"))
                        c.PesoAuditado = NullValue(rowCartaPorte("PesoAuditado"))

                        ' Added only after every column has been read, so a failing column read
                        ' stops the whole call rather than producing a partly filled entry.
                        d.Add(c)

                    Next


                    ' When the second result set is empty, Linhas_Carta_Porte is never assigned
                    ' and keeps whatever value the object starts with.
                    If dsCartas_Porte.Tables(1).Rows.Count > 0 Then
                        d.ForEach(Sub(c)
                                      ' DataTable.Select returns the matching DataRow array; for
                                      ' an ID of 42 the filter is ID_Carta_Porte = '42'. A Nothing
                                      ' ID concatenates as an empty string, so only lines whose
                                      ' ID_Carta_Porte compares equal to '' would match. The whole
                                      ' lines table is scanned once per note.
                                      c.Linhas_Carta_Porte = dsCartas_Porte.Tables(1).Select("ID_Carta_Porte = '" & c.ID & "'")
                                  End Sub)

                    End If

                End If

            End If

        End Using

        ' The list is returned after the DataSet is disposed, while the attached DataRow arrays
        ' stay reachable through Linhas_Carta_Porte.
        Return d

    End Function

#End Region

End Class
