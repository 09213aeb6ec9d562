' Reads carriage notes with their insurance data from SQL Server through stored procedures and
' registers insurance for a chosen subset of them. The two list readers fill a DataTable, close
' the connection, and then map each row into a CartaPorteSeguro object, so the mapping runs
' disconnected. Registar_Seguro takes such a list back and sends only the items whose Selecionada
' flag is true, all inside one transaction. The last method returns the procedure's result as a
' raw DataTable for one send ID. Each method opens its own connection from DALConn.StringCnn, and
' the methods keep no state between calls.
Imports System.Data.SqlClient
Imports Classes

Partial Public Class dalCartas_Porte
    Inherits dalBase
    '¨+=============================================
    '¦¦
    '¦¦  Procedimentos PArtilhados
    '¦¦
    '¦¦  Cartas de Porte
    '¦¦
    '¨+=============================================


    Public Function Ver_Cartas_Porte_Seguro() As List(Of CartaPorteSeguro)
        ' The list starts empty, so a procedure that returns no rows yields an empty list rather
        ' than Nothing.
        Dim lst As New List(Of CartaPorteSeguro)
        Using dtSource As New DataTable
            Using scnSql As New SqlConnection(DALConn.StringCnn)
                scnSql.Open()
                Using dadAdapter As New SqlDataAdapter("ver_Cartas_Porte_Seguro", scnSql)
                    dadAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                    dadAdapter.Fill(dtSource)
                End Using
                ' The table is fully buffered by Fill at this point, so the row mapping below does
                ' not need the connection.
                scnSql.Close()
            End Using

            If dtSource Is Nothing = False Then
                For Each drwRow As DataRow In dtSource.Rows
                    Dim Carta As New CartaPorteSeguro
                    ' IIf evaluates both branches before choosing, so ToString is called even on a
                    ' DBNull cell; that gives an empty string, which is then discarded.
                    Carta.ID = CStr(IIf(drwRow("ID") Is DBNull.Value, Nothing, drwRow("ID").ToString))
                    ' IIf returns Object, and for NULL the Nothing branch goes through CInt, which
                    ' gives 0. For example, a NULL Carta_Porte becomes 0 and a NULL Serie becomes
                    ' Nothing, so numeric fields cannot tell NULL from zero.
                    Carta.Carta_Porte = CInt(IIf(drwRow("Carta_Porte") Is DBNull.Value, Nothing, drwRow("Carta_Porte")))
                    Carta.Serie = CStr(IIf(drwRow("Serie") Is DBNull.Value, Nothing, drwRow("Serie")))
                    Carta.Utilizador = CStr(IIf(drwRow("Utilizador") Is DBNull.Value, Nothing, drwRow("Utilizador")))
                    Carta.Cliente = CStr(IIf(drwRow("Cliente") Is DBNull.Value, Nothing, drwRow("Cliente")))
                    Carta.Servico = CStr(IIf(drwRow("Servico") Is DBNull.Value, Nothing, drwRow("Servico")))
                    Carta.De = CStr(IIf(drwRow("De") Is DBNull.Value, Nothing, drwRow("De")))
                    Carta.NomeRemetente = CStr(IIf(drwRow("NomeRemetente") Is DBNull.Value, Nothing, drwRow("NomeRemetente")))
                    Carta.TelefoneRemetente = CStr(IIf(drwRow("TelefoneRemetente") Is DBNull.Value, Nothing, drwRow("TelefoneRemetente")))
                    Carta.Morada1Remetente = CStr(IIf(drwRow("Morada1Remetente") Is DBNull.Value, Nothing, drwRow("Morada1Remetente")))
                    Carta.Morada2Remetente = CStr(IIf(drwRow("Morada2Remetente") Is DBNull.Value, Nothing, drwRow("Morada2Remetente")))
                    Carta.CodigoPostalRemetente = CStr(IIf(drwRow("CodigoPostalRemetente") Is DBNull.Value, Nothing, drwRow("CodigoPostalRemetente")))
                    Carta.CidadeRemetente = CStr(IIf(drwRow("CidadeRemetente") Is DBNull.Value, Nothing, drwRow("CidadeRemetente")))
                    Carta.PaisRemetente = CStr(IIf(drwRow("PaisRemetente") Is DBNull.Value, Nothing, drwRow("PaisRemetente")))
                    Carta.Para = CStr(IIf(drwRow("Para") Is DBNull.Value, Nothing, drwRow("Para")))
                    Carta.NomeDestinatario = CStr(IIf(drwRow("NomeDestinatario") Is DBNull.Value, Nothing, drwRow("NomeDestinatario")))
                    Carta.TelefoneDestinatario = CStr(IIf(drwRow("TelefoneDestinatario") Is DBNull.Value, Nothing, drwRow("TelefoneDestinatario")))
                    Carta.Morada1Destinatario = CStr(IIf(drwRow("Morada1Destinatario") Is DBNull.Value, Nothing, drwRow("Morada1Destinatario")))
                    Carta.Morada2Destinatario = CStr(IIf(drwRow("Morada2Destinatario") Is DBNull.Value, Nothing, drwRow("Morada2Destinatario")))
                    Carta.CodigoPostalDestinatario = CStr(IIf(drwRow("CodigoPostalDestinatario") Is DBNull.Value, Nothing, drwRow("CodigoPostalDestinatario")))
                    Carta.CidadeDestinatario = CStr(IIf(drwRow("CidadeDestinatario") Is DBNull.Value, Nothing, drwRow("CidadeDestinatario")))
                    Carta.PaisDestinatario = CStr(IIf(drwRow("PaisDestinatario") Is DBNull.Value, Nothing, drwRow("PaisDestinatario")))
                    ' CChar keeps only the first character of the column text, so "AB" becomes
                    ' "A". A NULL gives the default Char (code 0).
                    Carta.Tipo_Destinatario = CChar(IIf(drwRow("Tipo_Destinatario") Is DBNull.Value, Nothing, drwRow("Tipo_Destinatario")))
                    ' CBool(Nothing) is False, so a NULL flag reads the same as an explicit false.
                    Carta.Contra_Reembolso = CBool(IIf(drwRow("Contra_Reembolso") Is DBNull.Value, Nothing, drwRow("Contra_Reembolso")))
                    Carta.Valor = CDec(IIf(drwRow("Valor") Is DBNull.Value, Nothing, drwRow("Valor")))
                    ' The explicit 0 default gives the same result as Nothing would through CDec.
                    ' Either way a NULL percentage reads as 0.
                    Carta.Contra_Reembolso_Percentagem = CDec(IIf(drwRow("Contra_Reembolso_Percentagem") Is DBNull.Value, 0, drwRow("Contra_Reembolso_Percentagem")))
                    Carta.paga_observacoes = CStr(IIf(drwRow("paga_observacoes") Is DBNull.Value, Nothing, drwRow("paga_observacoes")))
                    Carta.Empresa_Externa = CStr(IIf(drwRow("Empresa_Externa") Is DBNull.Value, Nothing, drwRow("Empresa_Externa")))
                    Carta.Num_Carta_Porte_Ext = CStr(IIf(drwRow("Num_Carta_Porte_Ext") Is DBNull.Value, Nothing, drwRow("Num_Carta_Porte_Ext")))
                    Carta.Servico_Ext = CStr(IIf(drwRow("Servico_Ext") Is DBNull.Value, Nothing, drwRow("Servico_Ext")))
                    Carta.Total_Pacotes = CShort(IIf(drwRow("Total_Pacotes") Is DBNull.Value, Nothing, drwRow("Total_Pacotes")))
                    Carta.Total_Kgs = CDec(IIf(drwRow("Total_Kgs") Is DBNull.Value, Nothing, drwRow("Total_Kgs")))
                    Carta.Relacao = CDec(IIf(drwRow("Relacao") Is DBNull.Value, Nothing, drwRow("Relacao")))
                    Carta.Taxa_Combustivel = CDec(IIf(drwRow("Taxa_Combustivel") Is DBNull.Value, Nothing, drwRow("Taxa_Combustivel")))
                    Carta.Taxa_Combustivel_Desconto = CDec(IIf(drwRow("Taxa_Combustivel_Desconto") Is DBNull.Value, 0, drwRow("Taxa_Combustivel_Desconto")))
                    Carta.Total = CDec(IIf(drwRow("Total") Is DBNull.Value, Nothing, drwRow("Total")))
                    ' A NULL Data becomes the default Date value (DateTime.MinValue), not Nothing,
                    ' so callers must test for that value to detect a missing date.
                    Carta.Data = CDate(IIf(drwRow("Data") Is DBNull.Value, Nothing, drwRow("Data")))
                    Carta.Estado = CStr(IIf(drwRow("Estado") Is DBNull.Value, Nothing, drwRow("Estado")))
                    Carta.Tipo = CChar(IIf(drwRow("Tipo") Is DBNull.Value, Nothing, drwRow("Tipo")))
                    Carta.validacao = CStr(IIf(drwRow("Validacao") Is DBNull.Value, Nothing, drwRow("Validacao")))
                    Carta.Pri_NumDoc = CInt(IIf(drwRow("Pri_NumDoc") Is DBNull.Value, Nothing, drwRow("Pri_NumDoc")))
                    Carta.Pri_TipoDoc = CStr(IIf(drwRow("Pri_TipoDoc") Is DBNull.Value, Nothing, drwRow("Pri_TipoDoc")))
                    Carta.Pri_Serie = CStr(IIf(drwRow("Pri_Serie") Is DBNull.Value, Nothing, drwRow("Pri_Serie")))
                    Carta.Pri_Filial = CStr(IIf(drwRow("Pri_Filial") Is DBNull.Value, Nothing, drwRow("Pri_Filial")))
                    Carta.Tipo_Pacote = CStr(IIf(drwRow("Tipo_Pacote") Is DBNull.Value, Nothing, drwRow("Tipo_Pacote")))
                    Carta.Pedido_Documento = CBool(IIf(drwRow("Pedido_Documento") Is DBNull.Value, Nothing, drwRow("Pedido_Documento")))
                    Carta.Pedido_Documento_Observacoes = CStr(IIf(drwRow("Pedido_Documento_Observacoes") Is DBNull.Value, Nothing, drwRow("Pedido_Documento_Observacoes")))
                    ' A NULL here falls back to False, and the decimal and Short columns below
                    ' fall back to 0. This matches what CBool, CDec or CShort would give for
                    ' Nothing.
                    Carta.Forma_Irregular = CBool(IIf(drwRow("Forma_Irregular") Is DBNull.Value, False, drwRow("Forma_Irregular")))
                    Carta.Valor_Forma_Irregular = CDec(IIf(drwRow("Valor_Forma_Irregular") Is DBNull.Value, 0, drwRow("Valor_Forma_Irregular")))
                    Carta.Seguro = CBool(IIf(drwRow("Seguro") Is DBNull.Value, False, drwRow("Seguro")))
                    Carta.Valor_Mercadoria = CDec(IIf(drwRow("Valor_Mercadoria") Is DBNull.Value, 0, drwRow("Valor_Mercadoria")))
                    Carta.Seguro_Valor = CDec(IIf(drwRow("Seguro_Valor") Is DBNull.Value, 0, drwRow("Seguro_Valor")))
                    Carta.Seguro_Desconto = CDec(IIf(drwRow("Seguro_Desconto") Is DBNull.Value, 0, drwRow("Seguro_Desconto")))
                    Carta.USA_EstadoRemetente = CStr(IIf(drwRow("USA_EstadoRemetente") Is DBNull.Value, Nothing, drwRow("USA_EstadoRemetente")))
                    Carta.USA_EstadoDestinatario = CStr(IIf(drwRow("USA_EstadoDestinatario") Is DBNull.Value, Nothing, drwRow("USA_EstadoDestinatario")))
                    Carta.Recolha_Entrega = CBool(IIf(drwRow("Recolha_Entrega") Is DBNull.Value, False, drwRow("Recolha_Entrega")))
                    Carta.Recolha_Pacotes = CShort(IIf(drwRow("Recolha_Pacotes") Is DBNull.Value, 0, drwRow("Recolha_Pacotes")))

                    ' These two columns are read only when the result set contains them. Indexing
                    ' a missing column by name would throw ArgumentException. When absent,
                    ' CodigoAT and CentroCustos keep their defaults. The Object value is assigned
                    ' without an explicit conversion.
                    If drwRow.Table.Columns.Contains("CodigoAT") Then Carta.CodigoAT = If(drwRow("CodigoAT") Is DBNull.Value, Nothing, drwRow("CodigoAT"))
                    If drwRow.Table.Columns.Contains("CentroCustos") Then Carta.CentroCustos = If(drwRow("CentroCustos") Is DBNull.Value, Nothing, drwRow("CentroCustos"))

                    ' servico
                    Carta.NomeServico = If(drwRow("ServicoNome") Is DBNull.Value, Nothing, drwRow("ServicoNome"))

                    ' Every returned row becomes one entry, in the order the procedure returned
                    ' them, and no filtering or de-duplication is done here.
                    lst.Add(Carta)
                Next
            End If
        End Using
        Return lst
    End Function

    ''' <summary>
    ''' Uses the same disconnected read as Ver_Cartas_Porte_Seguro but maps only a few columns.
    ''' Every other property of each CartaPorteSeguro keeps its default value.
    ''' </summary>
    Public Function ver_Cartas_Porte_Seguro_Pendente() As List(Of CartaPorteSeguro)
        Dim lst As New List(Of CartaPorteSeguro)

        Using dtSource As New DataTable
            Using scnSql As New SqlConnection(DALConn.StringCnn)
                scnSql.Open()
                Using dadAdapter As New SqlDataAdapter("ver_Cartas_Porte_Seguro_Pendente", scnSql)
                    dadAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                    dadAdapter.Fill(dtSource)
                End Using
                scnSql.Close()
            End Using

            If dtSource Is Nothing = False Then
                For Each drwRow As DataRow In dtSource.Rows
                    Dim Carta As New CartaPorteSeguro
                    ' Fills the string property CartaPorte, which is separate from the integer
                    ' Carta_Porte set by the other reader, so code reading Carta_Porte sees 0 for
                    ' these items.
                    Carta.CartaPorte = CStr(IIf(drwRow("CartaPorte") Is DBNull.Value, Nothing, drwRow("CartaPorte")))
                    Carta.Data = CDate(IIf(drwRow("Data") Is DBNull.Value, Nothing, drwRow("Data")))
                    Carta.Cliente = CStr(IIf(drwRow("Cliente") Is DBNull.Value, Nothing, drwRow("Cliente")))
                    Carta.CidadeRemetente = CStr(IIf(drwRow("CidadeRemetente") Is DBNull.Value, Nothing, drwRow("CidadeRemetente")))
                    Carta.PaisRemetente = CStr(IIf(drwRow("PaisRemetente") Is DBNull.Value, Nothing, drwRow("PaisRemetente")))
                    Carta.CidadeDestinatario = CStr(IIf(drwRow("CidadeDestinatario") Is DBNull.Value, Nothing, drwRow("CidadeDestinatario")))
                    Carta.PaisDestinatario = CStr(IIf(drwRow("PaisDestinatario") Is DBNull.Value, Nothing, drwRow("PaisDestinatario")))
                    ' The TipologiaCarga column is stored in Tipo_Mercadoria_Seguro; the column
                    ' and property names differ.
                    Carta.Tipo_Mercadoria_Seguro = CStr(IIf(drwRow("TipologiaCarga") Is DBNull.Value, Nothing, drwRow("TipologiaCarga")))
                    Carta.Descricao_Mercadoria_Seguro = CStr(IIf(drwRow("Descricao_Mercadoria_Seguro") Is DBNull.Value, Nothing, drwRow("Descricao_Mercadoria_Seguro")))
                    ' A NULL Valor_Mercadoria becomes 0 through CDec(Nothing).
                    Carta.Valor_Mercadoria = CDec(IIf(drwRow("Valor_Mercadoria") Is DBNull.Value, Nothing, drwRow("Valor_Mercadoria")))
                    lst.Add(Carta)
                Next
            End If
        End Using
        Return lst
    End Function

    ''' <summary>
    ''' Runs Registar_Carta_Porte_Seguro once for each item with Selecionada set, all in one
    ''' transaction. If any call throws, Commit is never reached and disposing the transaction rolls
    ''' back every earlier call, so either all selected items are registered or none are. An empty
    ''' list, or one with nothing selected, commits an empty transaction.
    ''' </summary>
    Public Sub Registar_Seguro(ByVal lstCPs As List(Of CartaPorteSeguro))
        Using dtSource As New DataTable

            Using scnSql As New SqlConnection(DALConn.StringCnn)
                scnSql.Open()
                Using sqlTranAlremex As SqlTransaction = scnSql.BeginTransaction()
                    ' Items are sent in list order, and unselected items are skipped without
                    ' touching the database.
                    For Each cp As CartaPorteSeguro In lstCPs
                        If cp.Selecionada Then
                            ' While the connection has a pending local transaction, each command
                            ' on it must be given that transaction. Otherwise ExecuteNonQuery
                            ' throws InvalidOperationException.
                            Using sqlCommand As New SqlCommand("Registar_Carta_Porte_Seguro", scnSql, sqlTranAlremex)
                                sqlCommand.CommandType = CommandType.StoredProcedure
                                ' AddWithValue infers each parameter's SQL type from the runtime
                                ' value, so the property types decide the parameter types. For
                                ' example, the Integer Carta_Porte is sent as int.
                                sqlCommand.Parameters.AddWithValue("@Carta_Porte", cp.Carta_Porte)
                                sqlCommand.Parameters.AddWithValue("@Serie", cp.Serie)
                                sqlCommand.Parameters.AddWithValue("@Interno", cp.Interno)
                                sqlCommand.ExecuteNonQuery()
                            End Using
                        End If
                    Next
                    ' Commit runs only after every selected item succeeded; the loop has no
                    ' per-item error handling.
                    sqlTranAlremex.Commit()
                End Using
                scnSql.Close()
            End Using
        End Using
    End Sub

    ' Cartas de Porte
    Public Function Ver_Cartas_Portes_CODs_Cartas(ID As Guid) As DataTable
        ' Returns the procedure's rows without mapping. If there are no matches, the table is
        ' empty but not Nothing, and its columns are whatever the procedure returns.
        Dim Dt As New DataTable
        Using scnSql As New SqlConnection(DALConn.StringCnn)
            scnSql.Open()
            Using adpSqlAdapter As New SqlDataAdapter("Ver_Cartas_Porte_CODs_Registadas_Carta", scnSql)
                adpSqlAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                ' The Guid is passed as the @ID_Envio parameter, which AddWithValue types as
                ' uniqueidentifier.
                adpSqlAdapter.SelectCommand.Parameters.AddWithValue("@ID_Envio", ID)
                adpSqlAdapter.Fill(Dt)
            End Using
            scnSql.Close()
        End Using
        Return Dt
    End Function

End Class
