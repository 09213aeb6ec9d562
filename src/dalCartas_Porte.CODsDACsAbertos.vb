' Data access for waybills of two kinds, DACs and CODs, all through SQL Server stored procedures.
' The read methods run a procedure filtered by Empresa into a DataTable. They then group the rows
' by lower-cased Username into client objects, each holding one item per row. The Registar_Envio
' methods tag every selected item with one new Guid inside a single transaction, and the Alterar
' methods update one item, sending default values as DBNull. Each method opens and disposes its
' own connection from DALConn.StringCnn, so no state is shared between calls; each Ver_..._Abertas
' method gets its rows by calling the matching _Exportar method first.
Imports Constantes
Imports Classes
Imports System.Data.SqlClient
Imports System.Data
Imports VistaDB
Imports VistaDB.Provider
Partial Public Class dalCartas_Porte
    Inherits dalBase
    ''' <summary>
    ''' Walks every client and every item, and calls Registo_Envio_Cartas_Portes_DACs once per
    ''' selected item, always passing the same ID. For example, two clients with three and one
    ''' selected items give four calls sharing one Guid. If Lista is Nothing, no connection is
    ''' opened and the Guid's default value is returned as it was created. A non-null list with
    ''' nothing selected still yields a fresh Guid and commits an empty transaction.
    ''' </summary>
    Public Function Registar_Envio_Cartas_Portes_DACs(ByVal Lista As List(Of clsCliente_Carta_Porte_DACs)) As Guid
        Dim ID As New Guid
        If Not Lista Is Nothing Then
            ID = Guid.NewGuid
            ' All inserts share this connection and transaction. If any ExecuteNonQuery throws,
            ' Commit is never reached, and disposing the uncommitted transaction rolls back every
            ' call made so far in this batch.
            Using regConn As New SqlConnection(DALConn.StringCnn)
                regConn.Open()
                Using reg_trans = regConn.BeginTransaction
                    For Each cliente In Lista
                        For Each item In cliente.Cartas_Porte
                            ' Only items the caller has flagged through Selecionada are
                            ' registered; unflagged items in the same client are skipped silently.
                            If item.Selecionada = True Then
                                ' The transaction must be passed to the command. SqlClient refuses
                                ' to execute a command on a connection that has a pending local
                                ' transaction unless the command is enlisted in it.
                                Dim reg As New SqlCommand("Registo_Envio_Cartas_Portes_DACs", regConn, reg_trans)
                                reg.CommandType = CommandType.StoredProcedure
                                reg.Parameters.AddWithValue("@ID_Envio", ID)
                                reg.Parameters.AddWithValue("@Carta_Porte", item.Carta_Porte)
                                reg.Parameters.AddWithValue("@Serie", item.Serie)
                                reg.ExecuteNonQuery()
                            End If

                        Next
                    Next
                    ' Commit happens once, after both loops, so the batch is stored all or
                    ' nothing.
                    reg_trans.Commit()
                End Using
            End Using
        End If

        Return ID
    End Function
    ''' <summary>
    ''' Returns the raw rows of Ver_Cartas_Porte_DACs_Abertas, which the grouped reader below also
    ''' builds on. A Nothing or empty Empresa is sent as DBNull, leaving the procedure to decide
    ''' what an unfiltered call returns. The returned table is never Nothing, though it may have no
    ''' rows.
    ''' </summary>
    Public Function Ver_Cartas_Portes_DACs_Abertas_Exportar(ByVal Empresa As String) As DataTable
        Dim Tabela As New DataTable
        Dim Lista As New List(Of clsCliente_Carta_Porte_DACs)
        Using Conn As New SqlConnection(DALConn.StringCnn)
            Conn.Open()
            Using da As New SqlDataAdapter("Ver_Cartas_Porte_DACs_Abertas", Conn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.Parameters.AddWithValue("@Empresa", If(Not String.IsNullOrEmpty(Empresa), Empresa, DBNull.Value))
                da.Fill(Tabela)
                Conn.Close()
            End Using
        End Using
        Return Tabela
    End Function
    ''' <summary>
    ''' Turns the flat rows into one client object per distinct Username, and each client's
    ''' Cartas_Porte keeps its rows in table order. Clients appear in the order their first row
    ''' appears. For example, rows with Username "Ana", "ANA" and "Rui" yield two clients, "ana"
    ''' with two items and "rui" with one. Finding the client is a linear scan of Lista for each
    ''' row, so the cost grows with rows times clients.
    ''' </summary>
    Public Function Ver_Cartas_Portes_DACs_Abertas(ByVal Empresa As String) As List(Of clsCliente_Carta_Porte_DACs)
        Dim Lista As New List(Of clsCliente_Carta_Porte_DACs)
        Dim Tabela As DataTable = Ver_Cartas_Portes_DACs_Abertas_Exportar(Empresa)
        If Not Tabela Is Nothing Then
            For Each row As DataRow In Tabela.Rows
                ' ************************************
                ' Se Cliente já existir lista adiciona e passa á frente
                ' ************************************
                Dim Cliente_Carta_Porte_DAC As clsCliente_Carta_Porte_DACs = Nothing
                For Each item In Lista
                    ' Both sides are lower-cased before comparing, so the grouping ignores case.
                    ' Rows whose Username is DBNull compare as Nothing, so they all fall into one
                    ' client whose Username is Nothing. VB string equality treats Nothing and an
                    ' empty string as equal, so those two cases group together too.
                    If If(item.Username Is Nothing, Nothing, item.Username.ToLower) = If(row.Item("Username") Is DBNull.Value, Nothing, row.Item("Username").ToString.ToLower) Then
                        Cliente_Carta_Porte_DAC = item
                        Exit For
                    End If
                Next
                ' ************************************
                ' Se Cliente não existir lista adiciona e passa á frente
                ' ************************************
                If Cliente_Carta_Porte_DAC Is Nothing Then
                    ' A client's Username and Nome come from its first row only, both lower-cased.
                    ' Differing Nome_Cliente values on later rows of the same user are ignored.
                    Cliente_Carta_Porte_DAC = New clsCliente_Carta_Porte_DACs
                    With Cliente_Carta_Porte_DAC
                        .Username = If(row.Item("Username") Is DBNull.Value, Nothing, row.Item("Username").ToString.ToLower)
                        .Nome = If(row.Item("Nome_Cliente") Is DBNull.Value, Nothing, row.Item("Nome_Cliente").ToString.ToLower)
                    End With
                    Lista.Add(Cliente_Carta_Porte_DAC)
                End If
                ' ************************************
                ' Linha para cada carta de porte
                ' ************************************
                Dim Carta_Porte_DACS As New clsCarta_Porte_DACs
                With Carta_Porte_DACS
                    ' Every column named here must be in the procedure's result. Otherwise
                    ' row.Item throws ArgumentException and the whole read fails. A DBNull value
                    ' becomes Nothing, which a value-typed property receives as its type's
                    ' default.
                    .Carta_Porte = If(row.Item("Carta_Porte") Is DBNull.Value, Nothing, row.Item("Carta_Porte"))
                    .Serie = If(row.Item("Serie") Is DBNull.Value, Nothing, row.Item("Serie"))
                    .Data = If(row.Item("Data") Is DBNull.Value, Nothing, row.Item("Data"))
                    .Nome = If(row.Item("Nome") Is DBNull.Value, Nothing, row.Item("Nome"))
                    .NomeRemetente = If(row.Item("NomeRemetente") Is DBNull.Value, Nothing, row.Item("NomeRemetente"))
                    .NomeDestinatario = If(row.Item("NomeDestinatario") Is DBNull.Value, Nothing, row.Item("NomeDestinatario"))
                    .CidadeDestinatario = If(row.Item("CidadeDestinatario") Is DBNull.Value, Nothing, row.Item("CidadeDestinatario"))
                    .Valor = If(row.Item("Valor") Is DBNull.Value, Nothing, row.Item("Valor"))
                    .Data_Entrada = If(row.Item("Data_Entrada") Is DBNull.Value, Nothing, row.Item("Data_Entrada"))
                    .Caso = If(row.Item("Caso") Is DBNull.Value, Nothing, row.Item("Caso"))
                    .Observacoes = If(row.Item("Observacoes") Is DBNull.Value, Nothing, row.Item("Observacoes"))
                    .Documento_Assinado = If(row.Item("Documento_Assinado") Is DBNull.Value, Nothing, row.Item("Documento_Assinado"))
                    .Data_Entrega_Cliente = If(row.Item("Data_Entrega_Cliente") Is DBNull.Value, Nothing, row.Item("Data_Entrega_Cliente"))
                    .Assinatura = If(row.Item("Assinatura") Is DBNull.Value, Nothing, row.Item("Assinatura"))
                    ' The property and column names differ here: Observacoes_Pagamento is filled
                    ' from Pedido_Documento_Observacoes.
                    .Observacoes_Pagamento = If(row.Item("Pedido_Documento_Observacoes") Is DBNull.Value, Nothing, row.Item("Pedido_Documento_Observacoes"))
                    ' Unlike every other field, a null DAC is stored as an empty string instead of
                    ' Nothing.
                    .DAC = If(row.Item("DAC") Is DBNull.Value, "", row.Item("DAC"))
                End With
                ' The item is added to whichever client was found or just created above, so every
                ' row lands in exactly one client.
                Cliente_Carta_Porte_DAC.Cartas_Porte.Add(Carta_Porte_DACS)
            Next
        End If
        Return Lista
    End Function
    ''' <summary>
    ''' Groups rows the same way as Ver_Cartas_Portes_DACs_Abertas, but from the
    ''' Ver_Cartas_Porte_DACs_Falta_Assinatura procedure, and does the fill and grouping inline. It
    ''' does not read a DAC column, so that property keeps whatever value a new clsCarta_Porte_DACs
    ''' starts with.
    ''' </summary>
    Public Function Ver_Cartas_Portes_DACs_Falta_Assinatura(ByVal Empresa As String) As List(Of clsCliente_Carta_Porte_DACs)
        Dim Lista As New List(Of clsCliente_Carta_Porte_DACs)
        Using Conn As New SqlConnection(DALConn.StringCnn)
            Conn.Open()
            Using da As New SqlDataAdapter("Ver_Cartas_Porte_DACs_Falta_Assinatura", Conn)
                Dim tabela As New DataTable
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.Parameters.AddWithValue("@Empresa", If(Not String.IsNullOrEmpty(Empresa), Empresa, DBNull.Value))
                da.Fill(tabela)
                ' The connection is closed as soon as the table is filled. The grouping loop below
                ' only touches the in-memory DataTable.
                Conn.Close()
                If Not tabela Is Nothing Then
                    For Each row As DataRow In tabela.Rows
                        ' ************************************
                        ' Se Cliente já existir lista adiciona e passa á frente
                        ' ************************************
                        Dim Cliente_Carta_Porte_DAC As clsCliente_Carta_Porte_DACs = Nothing
                        For Each item In Lista
                            ' Same case-insensitive Username match as in the open-items reader;
                            ' Nothing and DBNull users share one client.
                            If If(item.Username Is Nothing, Nothing, item.Username.ToLower) = If(row.Item("Username") Is DBNull.Value, Nothing, row.Item("Username").ToString.ToLower) Then
                                Cliente_Carta_Porte_DAC = item
                                Exit For
                            End If
                        Next
                        ' ************************************
                        ' Se Cliente não existir lista adiciona e passa á frente
                        ' ************************************
                        If Cliente_Carta_Porte_DAC Is Nothing Then
                            Cliente_Carta_Porte_DAC = New clsCliente_Carta_Porte_DACs
                            With Cliente_Carta_Porte_DAC
                                .Username = If(row.Item("Username") Is DBNull.Value, Nothing, row.Item("Username").ToString.ToLower)
                                .Nome = If(row.Item("Nome_Cliente") Is DBNull.Value, Nothing, row.Item("Nome_Cliente").ToString.ToLower)
                            End With
                            Lista.Add(Cliente_Carta_Porte_DAC)
                        End If
                        ' ************************************
                        ' Linha para cada carta de porte
                        ' ************************************
                        Dim Carta_Porte_DACS As New clsCarta_Porte_DACs
                        With Carta_Porte_DACS
                            ' These columns must all be returned by
                            ' Ver_Cartas_Porte_DACs_Falta_Assinatura, or row.Item throws. DBNull
                            ' becomes Nothing, as in the other readers.
                            .Carta_Porte = If(row.Item("Carta_Porte") Is DBNull.Value, Nothing, row.Item("Carta_Porte"))
                            .Serie = If(row.Item("Serie") Is DBNull.Value, Nothing, row.Item("Serie"))
                            .Data = If(row.Item("Data") Is DBNull.Value, Nothing, row.Item("Data"))
                            .Nome = If(row.Item("Nome") Is DBNull.Value, Nothing, row.Item("Nome"))
                            .NomeRemetente = If(row.Item("NomeRemetente") Is DBNull.Value, Nothing, row.Item("NomeRemetente"))
                            .NomeDestinatario = If(row.Item("NomeDestinatario") Is DBNull.Value, Nothing, row.Item("NomeDestinatario"))
                            .CidadeDestinatario = If(row.Item("CidadeDestinatario") Is DBNull.Value, Nothing, row.Item("CidadeDestinatario"))
                            .Valor = If(row.Item("Valor") Is DBNull.Value, Nothing, row.Item("Valor"))
                            .Data_Entrada = If(row.Item("Data_Entrada") Is DBNull.Value, Nothing, row.Item("Data_Entrada"))
                            .Caso = If(row.Item("Caso") Is DBNull.Value, Nothing, row.Item("Caso"))
                            .Observacoes = If(row.Item("Observacoes") Is DBNull.Value, Nothing, row.Item("Observacoes"))
                            .Documento_Assinado = If(row.Item("Documento_Assinado") Is DBNull.Value, Nothing, row.Item("Documento_Assinado"))
                            .Data_Entrega_Cliente = If(row.Item("Data_Entrega_Cliente") Is DBNull.Value, Nothing, row.Item("Data_Entrega_Cliente"))
                            .Assinatura = If(row.Item("Assinatura") Is DBNull.Value, Nothing, row.Item("Assinatura"))
                            .Observacoes_Pagamento = If(row.Item("Pedido_Documento_Observacoes") Is DBNull.Value, Nothing, row.Item("Pedido_Documento_Observacoes"))
                        End With
                        Cliente_Carta_Porte_DAC.Cartas_Porte.Add(Carta_Porte_DACS)
                    Next
                End If
            End Using
        End Using
        Return Lista
    End Function
    ''' <summary>
    ''' Updates one DAC item through Alterar_Cartas_Porte_DAC, identified by Carta_Porte and Serie.
    ''' Each field equal to its type's default, or an empty string, is sent as DBNull rather than as
    ''' that value. So the procedure cannot tell a False flag or an empty text from one that was
    ''' never set.
    ''' </summary>
    Public Sub Alterar_Carta_Porte_DACs(ByVal umaCarta_Porte As clsCarta_Porte_DACs)
        Using sqlConnS As New SqlConnection(DALConn.StringCnn)
            sqlConnS.Open()
            Using SQLComS As New SqlCommand("Alterar_Cartas_Porte_DAC", sqlConnS)
                SQLComS.CommandType = CommandType.StoredProcedure
                SQLComS.Parameters.AddWithValue("@Carta_Porte", If(umaCarta_Porte.Carta_Porte = Nothing, DBNull.Value, umaCarta_Porte.Carta_Porte))
                SQLComS.Parameters.AddWithValue("@Serie", If(Not String.IsNullOrEmpty(umaCarta_Porte.Serie), umaCarta_Porte.Serie, DBNull.Value))
                SQLComS.Parameters.AddWithValue("@Data_Entrada", If(umaCarta_Porte.Data_Entrada = Nothing, DBNull.Value, umaCarta_Porte.Data_Entrada))
                ' A False Caso is sent as DBNull, not as False; only True reaches the procedure as
                ' a value.
                SQLComS.Parameters.AddWithValue("@Caso", If(umaCarta_Porte.Caso = False, DBNull.Value, umaCarta_Porte.Caso))
                SQLComS.Parameters.AddWithValue("@Observacoes", If(Not String.IsNullOrEmpty(umaCarta_Porte.Observacoes), umaCarta_Porte.Observacoes, DBNull.Value))
                SQLComS.Parameters.AddWithValue("@Documento_Assinado", If(umaCarta_Porte.Documento_Assinado = False, DBNull.Value, umaCarta_Porte.Documento_Assinado))
                ' The delivery date is sent only when Documento_Assinado is True and a date is
                ' set. For example, Documento_Assinado False with a date filled in sends DBNull
                ' for both parameters, so the date is dropped.
                SQLComS.Parameters.AddWithValue("@Data_Entrega_Cliente", If(umaCarta_Porte.Documento_Assinado = True AndAlso Not umaCarta_Porte.Data_Entrega_Cliente = Nothing, umaCarta_Porte.Data_Entrega_Cliente, DBNull.Value))
                SQLComS.Parameters.AddWithValue("@Assinatura", If(Not String.IsNullOrEmpty(umaCarta_Porte.Assinatura), umaCarta_Porte.Assinatura, DBNull.Value))
                SQLComS.ExecuteNonQuery()
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' COD counterpart of Alterar_Carta_Porte_DACs, calling Alterar_Cartas_Porte_COD. It also sends
    ''' both payment methods and Valor, and maps defaults to DBNull in the same way.
    ''' </summary>
    Public Sub Alterar_Carta_Porte_CODs(ByVal umaCarta_Porte As clsCarta_Porte_CODs)
        Using sqlConnS As New SqlConnection(DALConn.StringCnn)
            sqlConnS.Open()
            Using SQLComS As New SqlCommand("Alterar_Cartas_Porte_COD", sqlConnS)
                SQLComS.CommandType = CommandType.StoredProcedure
                SQLComS.Parameters.AddWithValue("@Carta_Porte", If(umaCarta_Porte.Carta_Porte = Nothing, DBNull.Value, umaCarta_Porte.Carta_Porte))
                SQLComS.Parameters.AddWithValue("@Serie", If(Not String.IsNullOrEmpty(umaCarta_Porte.Serie), umaCarta_Porte.Serie, DBNull.Value))
                SQLComS.Parameters.AddWithValue("@Data_Entrada", If(umaCarta_Porte.Data_Entrada = Nothing, DBNull.Value, umaCarta_Porte.Data_Entrada))
                SQLComS.Parameters.AddWithValue("@Meio_Pagamento_Entrada", If(Not String.IsNullOrEmpty(umaCarta_Porte.Meio_Pagamento_Entrada), umaCarta_Porte.Meio_Pagamento_Entrada, DBNull.Value))
                SQLComS.Parameters.AddWithValue("@Meio_Pagamento_Saida", If(Not String.IsNullOrEmpty(umaCarta_Porte.Meio_Pagamento_Saida), umaCarta_Porte.Meio_Pagamento_Saida, DBNull.Value))
                SQLComS.Parameters.AddWithValue("@Caso", If(umaCarta_Porte.Caso = False, DBNull.Value, umaCarta_Porte.Caso))
                SQLComS.Parameters.AddWithValue("@Observacoes", If(Not String.IsNullOrEmpty(umaCarta_Porte.Observacoes), umaCarta_Porte.Observacoes, DBNull.Value))
                SQLComS.Parameters.AddWithValue("@Documento_Assinado", If(umaCarta_Porte.Documento_Assinado = False, DBNull.Value, umaCarta_Porte.Documento_Assinado))
                ' Same rule as for DACs: a delivery date is only passed along for a signed
                ' document.
                SQLComS.Parameters.AddWithValue("@Data_Entrega_Cliente", If(umaCarta_Porte.Documento_Assinado = True AndAlso Not umaCarta_Porte.Data_Entrega_Cliente = Nothing, umaCarta_Porte.Data_Entrega_Cliente, DBNull.Value))
                SQLComS.Parameters.AddWithValue("@Assinatura", If(Not String.IsNullOrEmpty(umaCarta_Porte.Assinatura), umaCarta_Porte.Assinatura, DBNull.Value))
                ' Valor is the only parameter passed without the default-to-DBNull mapping, so a
                ' zero amount reaches the procedure as zero. AddWithValue infers the SQL type from
                ' the property's runtime value.
                SQLComS.Parameters.AddWithValue("@Valor", umaCarta_Porte.Valor)
                SQLComS.ExecuteNonQuery()
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Returns the raw rows of Ver_Cartas_Porte_CODs_Abertas, with a Nothing or empty Empresa sent
    ''' as DBNull. Ver_Cartas_Portes_CODs_Abertas groups this table; the table itself is never
    ''' Nothing.
    ''' </summary>
    Public Function Ver_Cartas_Portes_CODs_Abertas_Exportar(ByVal Empresa As String) As DataTable
        Dim Tabela As New DataTable
        Dim Lista As New List(Of clsCliente_Carta_Porte_CODs)
        Using Conn As New SqlConnection(DALConn.StringCnn)
            Conn.Open()
            Using da As New SqlDataAdapter("Ver_Cartas_Porte_CODs_Abertas", Conn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.Parameters.AddWithValue("@Empresa", If(Not String.IsNullOrEmpty(Empresa), Empresa, DBNull.Value))
                Dim Tabela_Temp As New DataTable
                da.Fill(Tabela)
                Conn.Close()
            End Using
        End Using
        Return Tabela
    End Function
    ''' <summary>
    ''' Same batch registration as the DAC version, but calls Registo_Envio_Cartas_Portes_CODs.
    ''' Every selected item across all clients is sent under one new Guid in one transaction. A
    ''' Nothing list returns the Guid's default value without touching the database.
    ''' </summary>
    Public Function Registar_Envio_Cartas_Portes_CODs(ByVal Lista As List(Of clsCliente_Carta_Porte_CODs)) As Guid
        Dim ID As New Guid
        If Not Lista Is Nothing Then
            ID = Guid.NewGuid
            Using regConn As New SqlConnection(DALConn.StringCnn)
                regConn.Open()
                Using reg_trans = regConn.BeginTransaction
                    For Each cliente In Lista
                        For Each item In cliente.Cartas_Porte
                            If item.Selecionada = True Then
                                ' Enlisting the command in reg_trans is required while the
                                ' transaction is pending. It also ties each insert to the single
                                ' Commit below.
                                Dim reg As New SqlCommand("Registo_Envio_Cartas_Portes_CODs", regConn, reg_trans)
                                reg.CommandType = CommandType.StoredProcedure
                                reg.Parameters.AddWithValue("@ID_Envio", ID)
                                reg.Parameters.AddWithValue("@Carta_Porte", item.Carta_Porte)
                                reg.Parameters.AddWithValue("@Serie", item.Serie)
                                reg.ExecuteNonQuery()
                            End If

                        Next
                    Next
                    ' Reached only if every call succeeded. An exception skips it, and disposing
                    ' the transaction rolls the whole batch back.
                    reg_trans.Commit()
                End Using
            End Using
        End If

        Return ID
    End Function
    ''' <summary>
    ''' Groups the open COD rows into one client per lower-cased Username, in first-appearance
    ''' order, exactly as the DAC reader does. It additionally fills the payment methods,
    ''' Num_Carta_Porte_Ext and FilialDestino, and reads no DAC column.
    ''' </summary>
    Public Function Ver_Cartas_Portes_CODs_Abertas(ByVal Empresa As String) As List(Of clsCliente_Carta_Porte_CODs)
        Dim Lista As New List(Of clsCliente_Carta_Porte_CODs)
        Dim Tabela As DataTable = Ver_Cartas_Portes_CODs_Abertas_Exportar(Empresa)
        If Not Tabela Is Nothing Then
            For Each row As DataRow In Tabela.Rows
                ' ************************************
                ' Se Cliente já existir lista adiciona e passa á frente
                ' ************************************
                Dim Cliente_Carta_Porte_COD As clsCliente_Carta_Porte_CODs = Nothing
                For Each item In Lista
                    ' Case-insensitive match against clients already built. A DBNull Username
                    ' matches the client created for earlier null or empty usernames.
                    If If(item.Username Is Nothing, Nothing, item.Username.ToLower) = If(row.Item("Username") Is DBNull.Value, Nothing, row.Item("Username").ToString.ToLower) Then
                        Cliente_Carta_Porte_COD = item
                        Exit For
                    End If
                Next
                ' ************************************
                ' Se Cliente não existir lista adiciona e passa á frente
                ' ************************************
                If Cliente_Carta_Porte_COD Is Nothing Then
                    Cliente_Carta_Porte_COD = New clsCliente_Carta_Porte_CODs
                    With Cliente_Carta_Porte_COD
                        ' Client identity and name come from the first row of each user and are
                        ' stored lower-cased.
                        .Username = If(row.Item("Username") Is DBNull.Value, Nothing, row.Item("Username").ToString.ToLower)
                        .Nome = If(row.Item("Nome_Cliente") Is DBNull.Value, Nothing, row.Item("Nome_Cliente").ToString.ToLower)
                    End With
                    Lista.Add(Cliente_Carta_Porte_COD)
                End If
                ' ************************************
                ' Linha para cada carta de porte
                ' ************************************
                Dim Carta_Porte_CODS As New clsCarta_Porte_CODs
                With Carta_Porte_CODS
                    .Carta_Porte = If(row.Item("Carta_Porte") Is DBNull.Value, Nothing, row.Item("Carta_Porte"))
                    .Serie = If(row.Item("Serie") Is DBNull.Value, Nothing, row.Item("Serie"))
                    .Data = If(row.Item("Data") Is DBNull.Value, Nothing, row.Item("Data"))
                    .Nome = If(row.Item("Nome") Is DBNull.Value, Nothing, row.Item("Nome"))
                    .NomeRemetente = If(row.Item("NomeRemetente") Is DBNull.Value, Nothing, row.Item("NomeRemetente"))
                    .NomeDestinatario = If(row.Item("NomeDestinatario") Is DBNull.Value, Nothing, row.Item("NomeDestinatario"))
                    .CidadeDestinatario = If(row.Item("CidadeDestinatario") Is DBNull.Value, Nothing, row.Item("CidadeDestinatario"))
                    .Valor = If(row.Item("Valor") Is DBNull.Value, Nothing, row.Item("Valor"))
                    .Data_Entrada = If(row.Item("Data_Entrada") Is DBNull.Value, Nothing, row.Item("Data_Entrada"))
                    ' Payment-method columns exist only in the COD result. A missing column makes
                    ' row.Item throw, and DBNull becomes Nothing.
                    .Meio_Pagamento_Entrada = If(row.Item("Meio_Pagamento_Entrada") Is DBNull.Value, Nothing, row.Item("Meio_Pagamento_Entrada"))
                    .Meio_Pagamento_Saida = If(row.Item("Meio_Pagamento_Saida") Is DBNull.Value, Nothing, row.Item("Meio_Pagamento_Saida"))
                    .Caso = If(row.Item("Caso") Is DBNull.Value, Nothing, row.Item("Caso"))
                    .Observacoes = If(row.Item("Observacoes") Is DBNull.Value, Nothing, row.Item("Observacoes"))
                    .Documento_Assinado = If(row.Item("Documento_Assinado") Is DBNull.Value, Nothing, row.Item("Documento_Assinado"))
                    .Data_Entrega_Cliente = If(row.Item("Data_Entrega_Cliente") Is DBNull.Value, Nothing, row.Item("Data_Entrega_Cliente"))
                    .Assinatura = If(row.Item("Assinatura") Is DBNull.Value, Nothing, row.Item("Assinatura"))
                    ' As in the DAC readers, Observacoes_Pagamento is filled from the
                    ' Pedido_Documento_Observacoes column.
                    .Observacoes_Pagamento = If(row.Item("Pedido_Documento_Observacoes") Is DBNull.Value, Nothing, row.Item("Pedido_Documento_Observacoes"))
                    ' Num_Carta_Porte_Ext and FilialDestino are read only for CODs, so
                    ' Ver_Cartas_Porte_CODs_Abertas must return both columns.
                    .Num_Carta_Porte_Ext = If(row.Item("Num_Carta_Porte_Ext") Is DBNull.Value, Nothing, row.Item("Num_Carta_Porte_Ext"))
                    .FilialDestino = If(row.Item("FilialDestino") Is DBNull.Value, Nothing, row.Item("FilialDestino"))
                End With
                ' Appends the item to its client, keeping the table's row order within that
                ' client's Cartas_Porte.
                Cliente_Carta_Porte_COD.Cartas_Porte.Add(Carta_Porte_CODS)
            Next
        End If
        Return Lista
    End Function
End Class
