' Reads and writes consignment-note data through stored procedures on connections opened from
' DALConn.StringCnn. One group of calls fetches notes still awaiting a signature and groups them
' per client username. The caller can flag notes and pass the grouped list back so the selected
' ones are registered for email in one batch. Other calls record a manual price change or reassign
' a note's company. The last group builds warehouse-entry lists, one of which combines three
' result sets into notes, their state history and own-fleet notes.
Imports System.Data.SqlClient
Imports Transportes.Global.Common.TextFormat
Imports Classes

Partial Public Class dalCartas_Porte : Inherits dalBase

    ''' <summary>
    ''' Returns the procedure's rows unchanged as a DataTable;
    ''' Ver_Cartas_Portes_CODs_Falta_Assinatura also uses this method and groups its rows, so both
    ''' callers get the same filter.
    ''' </summary>
    Public Function Ver_Cartas_Portes_CODs_Falta_Assinatura_Exportar(Empresa As String) As DataTable
        Dim oTable As New DataTable
        Dim Clientes As New List(Of clsCliente_Carta_Porte_CODs)
        '-----------------------------------------------------
        Using cnn As New SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using adp As New SqlDataAdapter("Ver_Cartas_Porte_CODs_Falta_Assinatura", cnn)
                adp.SelectCommand.CommandType = CommandType.StoredProcedure
                ' A null or empty company is sent as DBNull rather than as an empty string, so the
                ' procedure receives no company value at all.
                adp.SelectCommand.Parameters.AddWithValue("@Empresa", If(String.IsNullOrEmpty(Empresa), DBNull.Value, Empresa))
                Dim ds As New DataTable
                adp.Fill(oTable)
                cnn.Close()
            End Using
        End Using
        Return oTable
    End Function
    ''' <summary>
    ''' Groups each signature-pending row under a client keyed by username, so the caller gets one
    ''' client object per distinct username, each carrying its own list of notes.
    ''' </summary>
    Public Function Ver_Cartas_Portes_CODs_Falta_Assinatura(Empresa As String) As List(Of clsCliente_Carta_Porte_CODs)
        Dim Clientes As New List(Of clsCliente_Carta_Porte_CODs)
        Dim Cliente As clsCliente_Carta_Porte_CODs
        Dim CartaPorte As clsCarta_Porte_CODs
        '-----------------------------------------------------
        Dim oTable As DataTable = Ver_Cartas_Portes_CODs_Falta_Assinatura_Exportar(Empresa)
        If oTable IsNot Nothing Then
            ' Each row scans the clients built so far; the work grows with rows times distinct
            ' usernames, which is fine for modest result sizes.
            For Each r As DataRow In oTable.Rows
                Cliente = Nothing
                For Each c As clsCliente_Carta_Porte_CODs In Clientes
                    ' The match ignores case: rows with "ABC" and "abc" fall under one client. In
                    ' VB string comparison Nothing equals Nothing and the empty string, so rows
                    ' whose username is null or empty also share a single client.
                    If If(c.Username Is Nothing, Nothing, c.Username.ToLower) = If(r("Username") Is DBNull.Value, Nothing, r("Username").ToString.ToLower) Then
                        Cliente = c
                        Exit For
                    End If
                Next
                ' The first row for a username creates the client and takes its name from that
                ' row. Later rows for the same username only add notes, even if their Nome_Cliente
                ' differs.
                If Cliente Is Nothing Then
                    Cliente = New clsCliente_Carta_Porte_CODs
                    Cliente.Username = If(r("Username") Is DBNull.Value, Nothing, r("Username").ToString.ToLower)
                    ' The client name is lowercased together with the username, so both are stored
                    ' in lowercase.
                    Cliente.Nome = If(r("Nome_Cliente") Is DBNull.Value, Nothing, r("Nome_Cliente").ToString.ToLower)
                    Clientes.Add(Cliente)
                End If

                CartaPorte = New clsCarta_Porte_CODs
                ' Each DBNull column becomes Nothing. If a property is a value type, assigning
                ' Nothing gives it that type's default value, such as 0.
                CartaPorte.Carta_Porte = If(r("Carta_Porte") Is DBNull.Value, Nothing, r("Carta_Porte"))
                CartaPorte.Serie = If(r("Serie") Is DBNull.Value, Nothing, r("Serie"))
                CartaPorte.Data = If(r("Data") Is DBNull.Value, Nothing, r("Data"))
                CartaPorte.Nome = If(r("Nome") Is DBNull.Value, Nothing, r("Nome"))
                CartaPorte.NomeRemetente = If(r("NomeRemetente") Is DBNull.Value, Nothing, r("NomeRemetente"))
                CartaPorte.NomeDestinatario = If(r("NomeDestinatario") Is DBNull.Value, Nothing, r("NomeDestinatario"))
                CartaPorte.CidadeDestinatario = If(r("CidadeDestinatario") Is DBNull.Value, Nothing, r("CidadeDestinatario"))
                CartaPorte.Valor = If(r("Valor") Is DBNull.Value, Nothing, r("Valor"))
                CartaPorte.Data_Entrada = If(r("Data_Entrada") Is DBNull.Value, Nothing, r("Data_Entrada"))
                CartaPorte.Meio_Pagamento_Entrada = If(r("Meio_Pagamento_Entrada") Is DBNull.Value, Nothing, r("Meio_Pagamento_Entrada"))
                CartaPorte.Meio_Pagamento_Saida = If(r("Meio_Pagamento_Saida") Is DBNull.Value, Nothing, r("Meio_Pagamento_Saida"))
                CartaPorte.Caso = If(r("Caso") Is DBNull.Value, Nothing, r("Caso"))
                CartaPorte.Observacoes = If(r("Observacoes") Is DBNull.Value, Nothing, r("Observacoes"))
                CartaPorte.Documento_Assinado = If(r("Documento_Assinado") Is DBNull.Value, Nothing, r("Documento_Assinado"))
                CartaPorte.Data_Entrega_Cliente = If(r("Data_Entrega_Cliente") Is DBNull.Value, Nothing, r("Data_Entrega_Cliente"))
                CartaPorte.Assinatura = If(r("Assinatura") Is DBNull.Value, Nothing, r("Assinatura"))
                ' The source column here is Pedido_Documento_Observacoes, which does not match the
                ' property's name.
                CartaPorte.Observacoes_Pagamento = If(r("Pedido_Documento_Observacoes") Is DBNull.Value, Nothing, r("Pedido_Documento_Observacoes"))
                CartaPorte.Num_Carta_Porte_Ext = If(r("Num_Carta_Porte_Ext") Is DBNull.Value, Nothing, r("Num_Carta_Porte_Ext"))
                CartaPorte.FilialDestino = If(r("FilialDestino") Is DBNull.Value, Nothing, r("FilialDestino"))
                ' Notes are appended in row order, so each client keeps the order the procedure
                ' returned.
                Cliente.Cartas_Porte.Add(CartaPorte)
            Next
        End If
        Return Clientes
    End Function

    Public Function RegistarEmailCartasPortesCODs(Lista As List(Of clsCliente_Carta_Porte_CODs)) As Guid
        ' Flattens the notes of every client and keeps only those with Selecionada set, so the
        ' client grouping is not part of what gets sent.
        Dim CartasPorte As New List(Of clsCarta_Porte_CODs)
        For Each c As clsCliente_Carta_Porte_CODs In Lista
            For Each cp As clsCarta_Porte_CODs In c.Cartas_Porte
                If cp.Selecionada Then
                    CartasPorte.Add(cp)
                End If
            Next
        Next

        ' When nothing is selected, no connection is opened and the procedure is not called.
        If CartasPorte.Count > 0 Then
            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using cmd As New SqlCommand("RegistarEmailCartasPortesCODs", cnn)
                    cmd.CommandType = CommandType.StoredProcedure
                    ' The whole selected list travels as one serialized parameter, so a single
                    ' procedure call registers the entire batch.
                    cmd.Parameters.AddWithValue("@CartasPorte", TextFormatHelper.SerializeObject(CartasPorte))
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End If
    End Function

    Public Function RegistarEmailAlteracaoPrecoManual(CartaPorte As String, PrecoManual As Decimal, PrecoManualFornecedor As Decimal, PrecoManualTaxaCombustivel As Decimal, NomeOperador As String, Data As DateTime) As Object
        Using cnn As New SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using cmd As New SqlCommand("RegistarEmailAlteracaoPrecoManual", cnn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@CartaPorte", CartaPorte)
                cmd.Parameters.AddWithValue("@PrecoManual", PrecoManual)
                cmd.Parameters.AddWithValue("@PrecoManualFornecedor", PrecoManualFornecedor)
                cmd.Parameters.AddWithValue("@PrecoManualTaxaCombustivel", PrecoManualTaxaCombustivel)
                cmd.Parameters.AddWithValue("@NomeOperador", NomeOperador)
                cmd.Parameters.AddWithValue("@DataCartaPorte", Data)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Function

    Public Sub AlterarCartaPorteEmpresa(alteracao As CartaPorteEmpresa, Operador As String)
        Using cnn As New SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using cmd As New SqlCommand("AlterarCartaPorteEmpresa", cnn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@CartaPorte", alteracao.CartaPorte)
                cmd.Parameters.AddWithValue("@Empresa_Externa", alteracao.Empresa)
                cmd.Parameters.AddWithValue("@Servico", alteracao.Servico)
                cmd.Parameters.AddWithValue("@Num_Carta_Porte_Ext", alteracao.NumeroExterno)
                cmd.Parameters.AddWithValue("@Recolha", alteracao.Recolha)
                cmd.Parameters.AddWithValue("@Operador", Operador)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub
    Public Function Ver_CP_Entrada_Armazem_XPTO() As List(Of clsEntradasArmazem)
        Dim Ls_retorno As New List(Of clsEntradasArmazem)
        Using oTable As New DataTable
            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()
                ' Fill loads only the first result set into the DataTable; any further sets the
                ' procedure returns are ignored here.
                Using adp As New SqlDataAdapter("Ver_CP_Entrada_Armazem", cnn)
                    adp.SelectCommand.CommandType = CommandType.StoredProcedure
                    adp.Fill(oTable)
                End Using
                cnn.Close()
            End Using
            If oTable IsNot Nothing Then
                For Each r As DataRow In oTable.Rows
                    Dim Obj_add As New clsEntradasArmazem
                    ' IIf returns Object, so each value is converted to the property's type when
                    ' assigned; a DBNull column gives Nothing.
                    Obj_add.CartaPorte = IIf(r("CartaPorte") Is DBNull.Value, Nothing, r("CartaPorte"))
                    Obj_add.Servico = IIf(r("Servico") Is DBNull.Value, Nothing, r("Servico"))
                    Obj_add.Data = IIf(r("Data") Is DBNull.Value, Nothing, r("Data"))
                    Obj_add.Estado = IIf(r("Estado") Is DBNull.Value, Nothing, r("Estado"))
                    Obj_add.NomeRemetente = IIf(r("NomeRemetente") Is DBNull.Value, Nothing, r("NomeRemetente"))
                    Obj_add.NomeDestinatario = IIf(r("NomeDestinatario") Is DBNull.Value, Nothing, r("NomeDestinatario"))
                    Obj_add.CidadeDestinatario = IIf(r("CidadeDestinatario") Is DBNull.Value, Nothing, r("CidadeDestinatario"))
                    Obj_add.Tipo_Pacote = IIf(r("Tipo_Pacote") Is DBNull.Value, Nothing, r("Tipo_Pacote"))
                    Obj_add.Total_Pacotes = IIf(r("Total_Pacotes") Is DBNull.Value, Nothing, r("Total_Pacotes"))
                    Obj_add.Total_Kgs = IIf(r("Total_Kgs") Is DBNull.Value, Nothing, r("Total_Kgs"))
                    Obj_add.Serie = IIf(r("Serie") Is DBNull.Value, Nothing, r("Serie"))
                    Obj_add.Carta_Porte = IIf(r("Carta_Porte") Is DBNull.Value, Nothing, r("Carta_Porte"))
                    Obj_add.Rota = IIf(r("Rota") Is DBNull.Value, Nothing, r("Rota"))
                    Obj_add.Descricao = IIf(r("Descricao") Is DBNull.Value, Nothing, r("Descricao"))
                    Obj_add.Estafeta = IIf(r("Estafeta") Is DBNull.Value, Nothing, r("Estafeta"))
                    Ls_retorno.Add(Obj_add)
                Next
            End If
        End Using
        Return Ls_retorno
    End Function
    ''' <summary>
    ''' Expects three result sets from the procedure: table 0 holds the notes, table 1 their state
    ''' history and table 2 own-fleet notes. Referring to Tables(1) or Tables(2) throws if the
    ''' procedure returns fewer sets.
    ''' </summary>
    Public Function Ver_CP_Entrada_Armazem(Filial As String) As List(Of clsEntradasArmazem)
        Using ds As New DataSet
            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using adp As New SqlDataAdapter("Ver_CP_Entrada_Armazem", cnn)
                    ' A null or empty branch is sent as DBNull, so the procedure gets no branch
                    ' value instead of an empty string.
                    adp.SelectCommand.Parameters.AddWithValue("@Filial", If(String.IsNullOrEmpty(Filial), DBNull.Value, Filial))
                    adp.SelectCommand.CommandType = CommandType.StoredProcedure
                    adp.Fill(ds)
                End Using
            End Using

            'Cartas_Porte
            Dim result As New List(Of clsEntradasArmazem)
            ' Null columns become 0, String.Empty or Date.MinValue, so callers never see Nothing
            ' in these fields.
            If ds.Tables(0).Rows.Count > 0 Then
                For Each r As DataRow In ds.Tables(0).Rows
                    Dim R_Add As New clsEntradasArmazem
                    R_Add.Carta_Porte = If(r("Carta_Porte") IsNot DBNull.Value, Convert.ToInt32(r("Carta_Porte")), 0)
                    R_Add.Serie = If(r("Serie") IsNot DBNull.Value, Convert.ToString(r("Serie")), String.Empty)
                    R_Add.CartaPorte = If(r("CartaPorte") IsNot DBNull.Value, Convert.ToString(r("CartaPorte")), String.Empty)
                    R_Add.Servico = If(r("Servico") IsNot DBNull.Value, Convert.ToString(r("Servico")), String.Empty)
                    R_Add.NomeRemetente = If(r("NomeRemetente") IsNot DBNull.Value, Convert.ToString(r("NomeRemetente")), String.Empty)
                    R_Add.NomeDestinatario = If(r("NomeDestinatario") IsNot DBNull.Value, Convert.ToString(r("NomeDestinatario")), String.Empty)
                    R_Add.CodigoPostalDestino = If(r("CodigoPostalDestino") IsNot DBNull.Value, Convert.ToString(r("CodigoPostalDestino")), String.Empty)
                    R_Add.CidadeDestinatario = If(r("CidadeDestinatario") IsNot DBNull.Value, Convert.ToString(r("CidadeDestinatario")), String.Empty)
                    ' Convert.ToInt16 throws OverflowException for a package count above 32767.
                    R_Add.Total_Pacotes = If(r("Total_Pacotes") IsNot DBNull.Value, Convert.ToInt16(r("Total_Pacotes")), 0)
                    R_Add.Total_Kgs = If(r("Total_Kgs") IsNot DBNull.Value, Convert.ToDecimal(r("Total_Kgs")), 0)
                    R_Add.Tipo_Pacote = If(r("Tipo_Pacote") IsNot DBNull.Value, Convert.ToString(r("Tipo_Pacote")), String.Empty)
                    R_Add.Data = If(r("Data") IsNot DBNull.Value, Convert.ToDateTime(r("Data")), Date.MinValue)
                    R_Add.Estado = If(r("Estado") IsNot DBNull.Value, Convert.ToString(r("Estado")), String.Empty)
                    R_Add.Operador = If(r("Operador") IsNot DBNull.Value, Convert.ToString(r("Operador")), String.Empty)
                    R_Add.FilialDestino = If(r("FilialDestino") IsNot DBNull.Value, Convert.ToString(r("FilialDestino")), String.Empty)
                    R_Add.Plataforma = If(r("Plataforma") IsNot DBNull.Value, Convert.ToString(r("Plataforma")), String.Empty)
                    R_Add.Rota = If(r("Rota") IsNot DBNull.Value, Convert.ToString(r("Rota")), String.Empty)
                    R_Add.Descricao = If(r("Descricao") IsNot DBNull.Value, Convert.ToString(r("Descricao")), String.Empty)
                    R_Add.Estafeta = If(r("Estafeta") IsNot DBNull.Value, Convert.ToString(r("Estafeta")), String.Empty)
                    result.Add(R_Add)
                Next
            End If

            'Estados
            If ds.Tables(1).Rows.Count > 0 Then
                ' Attaches each state row to the note with the same Carta_Porte and Serie. For
                ' example, a row for 123 with series "A" goes to note 123/"A".
                For Each r As DataRow In ds.Tables(1).Rows
                    ' Only notes from table 0 are in result at this point, so own-fleet notes from
                    ' table 2 never receive states. A state row with no matching note is dropped,
                    ' and if two notes share the key only the first one gets the state.
                    Dim estado = result.FirstOrDefault(Function(c) c.Carta_Porte = Convert.ToInt32(r("Carta_Porte")) And c.Serie = Convert.ToString(r("Serie")))
                    If estado IsNot Nothing Then
                        Dim est_Add As New clsCP_Estados
                        est_Add.Carta_Porte = If(r("Carta_Porte") IsNot DBNull.Value, Convert.ToInt32(r("Carta_Porte")), 0)
                        est_Add.Serie = If(r("Serie") IsNot DBNull.Value, Convert.ToString(r("Serie")), String.Empty)
                        est_Add.Estado = If(r("Estado") IsNot DBNull.Value, Convert.ToString(r("Estado")), String.Empty)
                        est_Add.Data = If(r("Data") IsNot DBNull.Value, Convert.ToDateTime(r("Data")), Date.MinValue)
                        est_Add.Operador = If(r("Operador") IsNot DBNull.Value, Convert.ToString(r("Operador")), String.Empty)
                        estado.Estados.Add(est_Add)
                    End If
                Next
            End If

            ' Own-fleet notes are built in a separate list with the same column mapping as table 0
            ' and added only after the states are attached.
            Dim result_minha_frota As New List(Of clsEntradasArmazem)
            'Cartas_Porte minha frota
            If ds.Tables(2).Rows.Count > 0 Then
                For Each r As DataRow In ds.Tables(2).Rows
                    Dim R_Add As New clsEntradasArmazem
                    R_Add.Carta_Porte = If(r("Carta_Porte") IsNot DBNull.Value, Convert.ToInt32(r("Carta_Porte")), 0)
                    R_Add.Serie = If(r("Serie") IsNot DBNull.Value, Convert.ToString(r("Serie")), String.Empty)
                    R_Add.CartaPorte = If(r("CartaPorte") IsNot DBNull.Value, Convert.ToString(r("CartaPorte")), String.Empty)
                    R_Add.Servico = If(r("Servico") IsNot DBNull.Value, Convert.ToString(r("Servico")), String.Empty)
                    R_Add.NomeRemetente = If(r("NomeRemetente") IsNot DBNull.Value, Convert.ToString(r("NomeRemetente")), String.Empty)
                    R_Add.NomeDestinatario = If(r("NomeDestinatario") IsNot DBNull.Value, Convert.ToString(r("NomeDestinatario")), String.Empty)
                    R_Add.CodigoPostalDestino = If(r("CodigoPostalDestino") IsNot DBNull.Value, Convert.ToString(r("CodigoPostalDestino")), String.Empty)
                    R_Add.CidadeDestinatario = If(r("CidadeDestinatario") IsNot DBNull.Value, Convert.ToString(r("CidadeDestinatario")), String.Empty)
                    R_Add.Total_Pacotes = If(r("Total_Pacotes") IsNot DBNull.Value, Convert.ToInt16(r("Total_Pacotes")), 0)
                    R_Add.Total_Kgs = If(r("Total_Kgs") IsNot DBNull.Value, Convert.ToDecimal(r("Total_Kgs")), 0)
                    R_Add.Tipo_Pacote = If(r("Tipo_Pacote") IsNot DBNull.Value, Convert.ToString(r("Tipo_Pacote")), String.Empty)
                    R_Add.Data = If(r("Data") IsNot DBNull.Value, Convert.ToDateTime(r("Data")), Date.MinValue)
                    R_Add.Estado = If(r("Estado") IsNot DBNull.Value, Convert.ToString(r("Estado")), String.Empty)
                    R_Add.Operador = If(r("Operador") IsNot DBNull.Value, Convert.ToString(r("Operador")), String.Empty)
                    R_Add.FilialDestino = If(r("FilialDestino") IsNot DBNull.Value, Convert.ToString(r("FilialDestino")), String.Empty)
                    R_Add.Plataforma = If(r("Plataforma") IsNot DBNull.Value, Convert.ToString(r("Plataforma")), String.Empty)
                    R_Add.Rota = If(r("Rota") IsNot DBNull.Value, Convert.ToString(r("Rota")), String.Empty)
                    R_Add.Descricao = If(r("Descricao") IsNot DBNull.Value, Convert.ToString(r("Descricao")), String.Empty)
                    R_Add.Estafeta = If(r("Estafeta") IsNot DBNull.Value, Convert.ToString(r("Estafeta")), String.Empty)
                    result_minha_frota.Add(R_Add)
                Next
            End If
            ' The returned list puts table 0 notes first and own-fleet notes after them, each
            ' group in the procedure's row order.
            result.AddRange(result_minha_frota)

            ' The objects are already detached from the DataSet, so returning inside the Using
            ' block is sound after ds is disposed.
            Return result
        End Using
    End Function

End Class
