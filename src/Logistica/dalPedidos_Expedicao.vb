' Reads and writes shipping requests, their delivery addresses, their per-locator box counts and
' their boxes in SQL Server, always through stored procedures. Callers get one shared instance
' from GetInstance. Each method opens its own connection from StringCnn, except RegistarExpedicao,
' which runs on the caller's connection and transaction. Inserts and updates write the address
' through dalMoradas first, then the request row, then one row per locator item, and commit only
' after all of them succeed. Reads fill multi-table DataSets and rebuild the object graph with
' getLista and getFicha, joining rows on Pedido_Expedicao and Localizador.
Imports System.Data.SqlClient
Imports Classes
Imports Classes.Logistica
Imports Transportes.Global.Common.TextFormat

Namespace Logistica
''' <summary>
''' Data access class for shipping requests; the connection string and the mapping helpers
''' (StringCnn, NullValueDB, getLista, getFicha) come from dalBase.
''' </summary>
Public Class dalPedidos_Expedicao
    Inherits dalBase

    ''' <summary>
    ''' Holds the single instance handed out by GetInstance; it is created on first use and kept for
    ''' the life of the process.
    ''' </summary>
    Private Shared MinhaInstancia As dalPedidos_Expedicao

    ''' <summary>
    ''' The first call creates the instance and every later call returns that same object, so the
    ''' class keeps no per-caller state.
    ''' </summary>
    Public Shared Function GetInstance() As dalPedidos_Expedicao
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New dalPedidos_Expedicao
        End If
        Return MinhaInstancia
    End Function

#Region "Insert"
    ''' <summary>
    ''' Saves one new request as one unit: address, then request row, then locator rows, all on one
    ''' connection and one transaction, so a failure in any step leaves none of them stored.
    ''' </summary>
    Public Sub Inserir(ByVal umPedido_Expedicao As clsPedido_Expedicao)

        Using cnn As New SqlConnection(StringCnn)
            cnn.Open()

            Using trans As SqlTransaction = cnn.BeginTransaction
                Dim daldMoradas As dalMoradas = dalMoradas.GetInstance
                ' The address gets a fresh Guid before it is inserted, because the request row
                ' references it through @Morada a few lines below.
                umPedido_Expedicao.Morada.Morada = Guid.NewGuid()
                daldMoradas.Inserir(umPedido_Expedicao.Morada, cnn, trans)

                Using cmd As New SqlCommand("Inserir_Pedido_Expedicao", cnn, trans)
                    cmd.CommandType = CommandType.StoredProcedure
                    ' The request key is generated here rather than by the database, because the
                    ' same value links every locator row inserted afterwards.
                    umPedido_Expedicao.Pedido_Expedicao = Guid.NewGuid
                    cmd.Parameters.AddWithValue("@Pedido_Expedicao", umPedido_Expedicao.Pedido_Expedicao)
                    cmd.Parameters.AddWithValue("@Cliente", NullValueDB(umPedido_Expedicao.Cliente.Username))
                    cmd.Parameters.AddWithValue("@Cliente_Final", NullValueDB(umPedido_Expedicao.Cliente_Final))
                    cmd.Parameters.AddWithValue("@Morada", NullValueDB(umPedido_Expedicao.Morada.Morada))
                    cmd.Parameters.AddWithValue("@Referencia", NullValueDB(umPedido_Expedicao.Referencia))
                    cmd.Parameters.AddWithValue("@SemExpedicao", umPedido_Expedicao.SemExpedicao)
                    cmd.Parameters.AddWithValue("@Operador", umPedido_Expedicao.Operador)
                    cmd.Parameters.AddWithValue("@ValorCobranca", umPedido_Expedicao.ValorCobranca)
                    cmd.Parameters.AddWithValue("@CobrancaDinheiro", umPedido_Expedicao.CobrancaDinheiro)
                    cmd.Parameters.AddWithValue("@Observacoes", NullValueDB(umPedido_Expedicao.Observacoes))


                    ' The database assigns the human-readable request number and returns it
                    ' through this output parameter; the value set before execution is not what
                    ' the caller keeps.
                    Dim parNumero As New SqlParameter("@Numero", SqlDbType.BigInt)
                    parNumero.Value = umPedido_Expedicao.Numero
                    parNumero.Direction = ParameterDirection.Output
                    cmd.Parameters.Add(parNumero)

                    cmd.ExecuteNonQuery()

                    ' Copies the database-assigned number back onto the caller's object, so after
                    ' the call the object carries both its new Guid and its number.
                    umPedido_Expedicao.Numero = parNumero.Value

                End Using

                ' Runs one insert per locator item, each tagged with the request key and the
                ' client's Username; an empty list inserts no items but still commits the request.
                For Each umLocalizadorNCaixas In umPedido_Expedicao.LocalizadorNCaixas
                    Using cmd As New SqlCommand("Inserir_Pedido_Expedicao_Localizador_NCaixa", cnn, trans)
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.Parameters.AddWithValue("@Pedido_Expedicao", umPedido_Expedicao.Pedido_Expedicao)
                        cmd.Parameters.AddWithValue("@Cliente", NullValueDB(umPedido_Expedicao.Cliente.Username))
                        cmd.Parameters.AddWithValue("@Localizador", NullValueDB(umLocalizadorNCaixas.Localizador))
                        cmd.Parameters.AddWithValue("@NCaixas", NullValueDB(umLocalizadorNCaixas.NCaixas))
                        ' In Visual Basic, comparing a String to Nothing with = also matches the
                        ' empty string, so both Nothing and "" are sent as "" and never as NULL.
                        cmd.Parameters.AddWithValue("@PedidoCliente", If(umLocalizadorNCaixas.PedidoCliente = Nothing, "", umLocalizadorNCaixas.PedidoCliente))
                        cmd.ExecuteNonQuery()
                    End Using
                Next
                ' Commit comes only after every item is written; if anything above throws,
                ' disposing the uncommitted transaction rolls back the address, the request and
                ' the items.
                trans.Commit()
                cnn.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Batch form of Inserir: every request in the list shares one transaction, so one failing
    ''' request rolls back the whole batch. Unlike the single-item overload, it sends no operator,
    ''' charge amount, cash-on-delivery flag or notes to the procedure.
    ''' </summary>
    Public Sub Inserir(ByVal PedidoExpedicao As List(Of clsPedido_Expedicao))
        Using cnn As New SqlConnection(StringCnn)
            cnn.Open()

            Using trans As SqlTransaction = cnn.BeginTransaction
                PedidoExpedicao.ForEach(Sub(umPedido_Expedicao)
                                            Dim daldMoradas As dalMoradas = dalMoradas.GetInstance
                                            ' As in the single insert, each address gets its own
                                            ' new Guid before insertion so that request's @Morada
                                            ' parameter can point to it.
                                            umPedido_Expedicao.Morada.Morada = Guid.NewGuid()
                                            daldMoradas.Inserir(umPedido_Expedicao.Morada, cnn, trans)

                                            Using cmd As New SqlCommand("Inserir_Pedido_Expedicao", cnn, trans)
                                                cmd.CommandType = CommandType.StoredProcedure
                                                ' Each request in the batch gets its own new Guid,
                                                ' and its child locator rows below use that key.
                                                umPedido_Expedicao.Pedido_Expedicao = Guid.NewGuid
                                                cmd.Parameters.AddWithValue("@Pedido_Expedicao", umPedido_Expedicao.Pedido_Expedicao)
                                                cmd.Parameters.AddWithValue("@Cliente", NullValueDB(umPedido_Expedicao.Cliente.Username))
                                                cmd.Parameters.AddWithValue("@Cliente_Final", NullValueDB(umPedido_Expedicao.Cliente_Final))
                                                cmd.Parameters.AddWithValue("@Morada", NullValueDB(umPedido_Expedicao.Morada.Morada))
                                                cmd.Parameters.AddWithValue("@Referencia", NullValueDB(umPedido_Expedicao.Referencia))
                                                cmd.Parameters.AddWithValue("@SemExpedicao", umPedido_Expedicao.SemExpedicao)


                                                Dim parNumero As New SqlParameter("@Numero", SqlDbType.BigInt)
                                                parNumero.Value = umPedido_Expedicao.Numero
                                                parNumero.Direction = ParameterDirection.Output
                                                cmd.Parameters.Add(parNumero)

                                                cmd.ExecuteNonQuery()

                                                ' The database-assigned number is written back on
                                                ' each list element, so the caller reads the numbers
                                                ' from the same list it passed in.
                                                umPedido_Expedicao.Numero = parNumero.Value

                                            End Using

                                            For Each umLocalizadorNCaixas In umPedido_Expedicao.LocalizadorNCaixas
                                                Using cmd As New SqlCommand("Inserir_Pedido_Expedicao_Localizador_NCaixa", cnn, trans)
                                                    cmd.CommandType = CommandType.StoredProcedure
                                                    cmd.Parameters.AddWithValue("@Pedido_Expedicao", umPedido_Expedicao.Pedido_Expedicao)
                                                    cmd.Parameters.AddWithValue("@Cliente", NullValueDB(umPedido_Expedicao.Cliente.Username))
                                                    cmd.Parameters.AddWithValue("@Localizador", NullValueDB(umLocalizadorNCaixas.Localizador))
                                                    cmd.Parameters.AddWithValue("@NCaixas", NullValueDB(umLocalizadorNCaixas.NCaixas))
                                                    cmd.Parameters.AddWithValue("@PedidoCliente", If(umLocalizadorNCaixas.PedidoCliente = Nothing, "", umLocalizadorNCaixas.PedidoCliente))
                                                    cmd.ExecuteNonQuery()
                                                End Using
                                            Next
                                        End Sub)
                ' Reached only when the lambda has run for every element without throwing; an
                ' empty list commits an empty transaction.
                trans.Commit()
                cnn.Close()
            End Using
        End Using

    End Sub
#End Region


#Region "Delete"
    ''' <summary>
    ''' Deletes one request by key on its own connection; no transaction is opened here, so whatever
    ''' Eliminar_Pedido_Expedicao removes is removed at once.
    ''' </summary>
    Public Sub Eliminar(Pedido_Expedicao As Guid, Optional ByRef conn As SqlConnection = Nothing, Optional ByRef trans As SqlTransaction = Nothing)
        ' delete from DB
        Using cnn As New SqlConnection(StringCnn)
            cnn.Open()
            Using cmd As New SqlCommand("Eliminar_Pedido_Expedicao", cnn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Pedido_Expedicao", Pedido_Expedicao)
                cmd.ExecuteNonQuery()
                cnn.Close()
            End Using
        End Using
    End Sub

#End Region


#Region "Update"
    ''' <summary>
    ''' Updates a request as one unit: the existing address row is updated in place (no new Guid),
    ''' then the request row, then the locator items, all in one transaction.
    ''' </summary>
    Public Sub Alterar(umPedido_Expedicao As clsPedido_Expedicao)

        Using cnn As New SqlConnection(StringCnn)
            cnn.Open()

            Using trans As SqlTransaction = cnn.BeginTransaction
                Dim daldMoradas As dalMoradas = dalMoradas.GetInstance
                ' The address goes first and keeps its current Morada key, which is the value sent
                ' again as @Morada in the request update.
                daldMoradas.Alterar(umPedido_Expedicao.Morada, cnn, trans)

                Using cmd As New SqlCommand("Alterar_Pedido_Expedicao", cnn, trans)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@Pedido_Expedicao", umPedido_Expedicao.Pedido_Expedicao)
                    cmd.Parameters.AddWithValue("@Cliente", NullValueDB(umPedido_Expedicao.Cliente.Username))
                    cmd.Parameters.AddWithValue("@Cliente_Final", NullValueDB(umPedido_Expedicao.Cliente_Final))
                    cmd.Parameters.AddWithValue("@Morada", NullValueDB(umPedido_Expedicao.Morada.Morada))
                    cmd.Parameters.AddWithValue("@Referencia", NullValueDB(umPedido_Expedicao.Referencia))
                    cmd.Parameters.AddWithValue("@SemExpedicao", umPedido_Expedicao.SemExpedicao)
                    ' Unlike Inserir, the charge amount is passed through NullValueDB here.
                    cmd.Parameters.AddWithValue("@ValorCobranca", NullValueDB(umPedido_Expedicao.ValorCobranca))
                    cmd.Parameters.AddWithValue("@CobrancaDinheiro", umPedido_Expedicao.CobrancaDinheiro)
                    cmd.Parameters.AddWithValue("@Observacoes", NullValueDB(umPedido_Expedicao.Observacoes))


                    cmd.ExecuteNonQuery()
                End Using

                ' Each current locator item is sent through the same insert procedure that Inserir
                ' uses, inside this transaction.
                For Each umLocalizadorNCaixas In umPedido_Expedicao.LocalizadorNCaixas
                    Using cmd As New SqlCommand("Inserir_Pedido_Expedicao_Localizador_NCaixa", cnn, trans)
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.Parameters.AddWithValue("@Pedido_Expedicao", umPedido_Expedicao.Pedido_Expedicao)
                        cmd.Parameters.AddWithValue("@Cliente", NullValueDB(umPedido_Expedicao.Cliente.Username))
                        cmd.Parameters.AddWithValue("@Localizador", NullValueDB(umLocalizadorNCaixas.Localizador))
                        cmd.Parameters.AddWithValue("@NCaixas", NullValueDB(umLocalizadorNCaixas.NCaixas))
                        cmd.Parameters.AddWithValue("@PedidoCliente", If(umLocalizadorNCaixas.PedidoCliente = Nothing, "", umLocalizadorNCaixas.PedidoCliente))
                        cmd.ExecuteNonQuery()
                    End Using
                Next
                ' Commits address, request and items together; an exception before this point
                ' rolls all of them back when the transaction is disposed.
                trans.Commit()
                cnn.Close()
            End Using
        End Using
    End Sub
#End Region


#Region "List"
    ''' <summary>
    ''' Returns every request that ver_Pedidos_Expedicao yields as flat objects; no address, client,
    ''' locator or box objects are attached.
    ''' </summary>
    Public Function Lista(Optional ByRef conn As SqlConnection = Nothing, Optional ByRef trans As SqlTransaction = Nothing) As List(Of clsPedido_Expedicao)
        Dim output As New List(Of clsPedido_Expedicao)
        ' get a datatable from db
        Using dt As New DataTable
            Using cnn As New SqlConnection(StringCnn)
                cnn.Open()
                Using da As New SqlDataAdapter("ver_Pedidos_Expedicao", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure

                    da.Fill(dt)
                    cnn.Close()
                End Using
            End Using
            ' convert the datatable to the object
            output = getLista(Of clsPedido_Expedicao)(dt)
        End Using
        Return output
    End Function

    ''' <summary>
    ''' Loads one request by key into a flat object via getFicha; nested address, client and locator
    ''' data are not filled in.
    ''' </summary>
    Public Function Ficha(Pedido_Expedicao As Guid, Optional ByRef conn As SqlConnection = Nothing, Optional ByRef trans As SqlTransaction = Nothing) As clsPedido_Expedicao
        Dim output As clsPedido_Expedicao = Nothing
        ' get a datatable from db
        Using dt As New DataTable
            Using cnn As New SqlConnection(StringCnn)
                cnn.Open()
                Using da As New SqlDataAdapter("ver_Pedido_Expedicao", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Pedido_Expedicao", Pedido_Expedicao)
                    da.Fill(dt)
                    cnn.Close()
                End Using
            End Using
            ' convert the datatable to the object
            output = getFicha(Of clsPedido_Expedicao)(dt)
        End Using
        Return output
    End Function

    ''' <summary>
    ''' Loads one request by its number with its nested data. The procedure returns three result
    ''' sets: table 0 holds the request row with address columns prefixed "Moradas_" and client
    ''' columns prefixed "Utilizadores_", table 1 the locator items, and table 2 the boxes.
    ''' </summary>
    Public Function Ficha(Numero As Long, Optional ByRef conn As SqlConnection = Nothing, Optional ByRef trans As SqlTransaction = Nothing) As clsPedido_Expedicao
        Dim output As clsPedido_Expedicao = Nothing
        ' get a datatable from db
        Using ds As New DataSet
            Using cnn As New SqlConnection(StringCnn)
                cnn.Open()
                Using da As New SqlDataAdapter("ver_Pedido_Expedicao_Numero", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Numero", Numero)
                    da.Fill(ds)
                    cnn.Close()
                End Using
            End Using

            ' convert the datatable to the object
            output = getFicha(Of clsPedido_Expedicao)(ds.Tables(0))
            ' When no request row matches, Nothing is returned and tables 1 and 2 are never read.
            If Not output Is Nothing Then
                ' The same request row is mapped a second time with a column prefix, so the
                ' address and the client are rebuilt from their prefixed columns without another
                ' query.
                output.Morada = getFicha(Of clsMorada)(ds.Tables(0), "Moradas_")
                output.Cliente = getFicha(Of clsUtilizadores)(ds.Tables(0), "Utilizadores_")

                output.LocalizadorNCaixas = getLista(Of clsLocalizadorNCaixas)(ds.Tables(1))
                Dim caixas As List(Of clsCaixa) = getLista(Of clsCaixa)(ds.Tables(2))

                ' Boxes are attached only when both lists were mapped; otherwise the locator items
                ' keep whatever Caixas value getLista gave them.
                If (Not output.LocalizadorNCaixas Is Nothing AndAlso Not caixas Is Nothing) Then
                    For Each umLocalizadorNCaixas In output.LocalizadorNCaixas
                        ' Each locator gets the boxes whose Localizador equals its own with a
                        ' plain = compare; e.g. locator "A1" with box rows A1, B2, A1 receives two
                        ' boxes. Only the locator is compared here, not PedidoCliente.
                        umLocalizadorNCaixas.Caixas = caixas.Where(Function(caixa) caixa.Localizador = umLocalizadorNCaixas.Localizador).ToList
                    Next

                End If
            End If
        End Using
        Return output
    End Function

    ''' <summary>
    ''' Lists requests for a state, a day and optionally one client, with address, client, locator
    ''' items and boxes attached to each. The procedure returns requests in table 0, locator items
    ''' in table 1 and boxes in table 2, all keyed by Pedido_Expedicao.
    ''' </summary>
    Public Function Lista(Estado As enumPedidoExpedicaoEstado, Dia As Date, Cliente As String, Optional ByRef conn As SqlConnection = Nothing, Optional ByRef trans As SqlTransaction = Nothing) As List(Of clsPedido_Expedicao)
        Dim output As List(Of clsPedido_Expedicao)
        ' get a datatable from db
        Using ds As New DataSet
            Using cnn As New SqlConnection(StringCnn)
                cnn.Open()
                Using da As New SqlDataAdapter("verPedidosExpedicao", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    ' The state becomes three flags, of which at most one is true: SemExpedicao
                    ' gives @SemExpedicao, Registado gives @PorValidar and Expedida gives
                    ' @Expedidas; any other state sends all three as False.
                    da.SelectCommand.Parameters.AddWithValue("@SemExpedicao", Estado = enumPedidoExpedicaoEstado.SemExpedicao)
                    da.SelectCommand.Parameters.AddWithValue("@PorValidar", Estado = enumPedidoExpedicaoEstado.Registado)
                    da.SelectCommand.Parameters.AddWithValue("@Expedidas", Estado = enumPedidoExpedicaoEstado.Expedida)
                    da.SelectCommand.Parameters.AddWithValue("Data", Dia)
                    ' An empty or Nothing client is sent as DBNull rather than "".
                    da.SelectCommand.Parameters.AddWithValue("Cliente", If(Not String.IsNullOrEmpty(Cliente), Cliente, DBNull.Value))
                    da.Fill(ds)
                    cnn.Close()
                End Using
            End Using

            ' convert the datatable to the object
            output = getLista(Of clsPedido_Expedicao)(ds.Tables(0))
            If (Not output Is Nothing) Then
                For Each umPedido_Expedicao In output
                    'Add Cliente & Morada
                    Dim dr As EnumerableRowCollection(Of DataRow) = ds.Tables(0).AsEnumerable.Where(Function(x) x("Pedido_Expedicao") = umPedido_Expedicao.Pedido_Expedicao)
                    If (dr.Count > 0) Then
                        Using dtCliente As DataTable = dr.CopyToDataTable
                            umPedido_Expedicao.Morada = getFicha(Of clsMorada)(dtCliente, "Moradas_")
                            umPedido_Expedicao.Cliente = getFicha(Of clsUtilizadores)(dtCliente, "Utilizadores_")

                        End Using
                    End If

                    'Add LocalizadorNCaixas
                    If ds.Tables.Count > 1 AndAlso ds.Tables(1).Rows.Count > 0 Then
                        Dim drLocalizadorNCaixas As EnumerableRowCollection(Of DataRow) = ds.Tables(1).AsEnumerable.Where(Function(x) x("Pedido_Expedicao") = umPedido_Expedicao.Pedido_Expedicao)
                        ' CopyToDataTable is called only after Count shows at least one row,
                        ' because it throws on an empty sequence.
                        If (drLocalizadorNCaixas.Count > 0) Then
                            Using dtLocalizadorNCaixas As DataTable = drLocalizadorNCaixas.CopyToDataTable
                                umPedido_Expedicao.LocalizadorNCaixas = getLista(Of clsLocalizadorNCaixas)(dtLocalizadorNCaixas)

                            End Using
                        End If
                    End If

                    'Add Caixas
                    If ds.Tables.Count > 2 AndAlso ds.Tables(2).Rows.Count > 0 Then
                        Dim drCaixas As EnumerableRowCollection(Of DataRow) = ds.Tables(2).AsEnumerable.Where(Function(x) x("Pedido_Expedicao") = umPedido_Expedicao.Pedido_Expedicao)
                        If (drCaixas.Count > 0) Then
                            Using dtCaixas As DataTable = drCaixas.CopyToDataTable
                                Dim caixas As List(Of clsCaixa) = getLista(Of clsCaixa)(dtCaixas)
                                ' Boxes are distributed only when this request has locator items
                                ' and the boxes were mapped.
                                If (Not umPedido_Expedicao.LocalizadorNCaixas Is Nothing AndAlso Not caixas Is Nothing) Then
                                    For Each umLocalizadorNCaixas In umPedido_Expedicao.LocalizadorNCaixas
                                        ' A box belongs to a locator item when both Localizador
                                        ' and PedidoCliente match after ToLower, so "ab1"/"P7"
                                        ' matches "AB1"/"p7". One locator code can therefore
                                        ' appear under several client orders without their boxes
                                        ' being mixed.
                                        umLocalizadorNCaixas.Caixas = caixas.Where(Function(caixa) caixa.Localizador.ToLower = umLocalizadorNCaixas.Localizador.ToLower And caixa.PedidoCliente.ToLower = umLocalizadorNCaixas.PedidoCliente.ToLower).ToList
                                    Next
                                End If
                            End Using
                        End If
                    End If

                Next
            End If
        End Using
        Return output
    End Function

    ''' <summary>
    ''' Same assembly as the single-day Lista, but verPedidosExpedicaoDatas filters on a DataInicio
    ''' to Datafim range; the state flags, the client handling and the box matching by locator plus
    ''' client order, ignoring case, are identical.
    ''' </summary>
    Public Function Lista(Estado As enumPedidoExpedicaoEstado, DataInicio As Date, Datafim As Date, Cliente As String, Optional ByRef conn As SqlConnection = Nothing, Optional ByRef trans As SqlTransaction = Nothing) As List(Of clsPedido_Expedicao)
        Dim output As List(Of clsPedido_Expedicao)
        ' get a datatable from db
        Using ds As New DataSet
            Using cnn As New SqlConnection(StringCnn)
                cnn.Open()
                Using da As New SqlDataAdapter("verPedidosExpedicaoDatas", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@SemExpedicao", Estado = enumPedidoExpedicaoEstado.SemExpedicao)
                    da.SelectCommand.Parameters.AddWithValue("@PorValidar", Estado = enumPedidoExpedicaoEstado.Registado)
                    da.SelectCommand.Parameters.AddWithValue("@Expedidas", Estado = enumPedidoExpedicaoEstado.Expedida)
                    da.SelectCommand.Parameters.AddWithValue("DataInicio", DataInicio)
                    da.SelectCommand.Parameters.AddWithValue("Datafim", Datafim)
                    da.SelectCommand.Parameters.AddWithValue("Cliente", If(Not String.IsNullOrEmpty(Cliente), Cliente, DBNull.Value))
                    da.Fill(ds)
                    cnn.Close()
                End Using
            End Using

            ' convert the datatable to the object
            output = getLista(Of clsPedido_Expedicao)(ds.Tables(0))
            If (Not output Is Nothing) Then
                For Each umPedido_Expedicao In output
                    'Add Cliente & Morada
                    Dim dr As EnumerableRowCollection(Of DataRow) = ds.Tables(0).AsEnumerable.Where(Function(x) x("Pedido_Expedicao") = umPedido_Expedicao.Pedido_Expedicao)
                    If (dr.Count > 0) Then
                        Using dtCliente As DataTable = dr.CopyToDataTable
                            umPedido_Expedicao.Morada = getFicha(Of clsMorada)(dtCliente, "Moradas_")
                            umPedido_Expedicao.Cliente = getFicha(Of clsUtilizadores)(dtCliente, "Utilizadores_")

                        End Using
                    End If

                    'Add LocalizadorNCaixas
                    If ds.Tables.Count > 1 AndAlso ds.Tables(1).Rows.Count > 0 Then
                        Dim drLocalizadorNCaixas As EnumerableRowCollection(Of DataRow) = ds.Tables(1).AsEnumerable.Where(Function(x) x("Pedido_Expedicao") = umPedido_Expedicao.Pedido_Expedicao)
                        If (drLocalizadorNCaixas.Count > 0) Then
                            Using dtLocalizadorNCaixas As DataTable = drLocalizadorNCaixas.CopyToDataTable
                                umPedido_Expedicao.LocalizadorNCaixas = getLista(Of clsLocalizadorNCaixas)(dtLocalizadorNCaixas)

                            End Using
                        End If
                    End If

                    'Add Caixas
                    If ds.Tables.Count > 2 AndAlso ds.Tables(2).Rows.Count > 0 Then
                        Dim drCaixas As EnumerableRowCollection(Of DataRow) = ds.Tables(2).AsEnumerable.Where(Function(x) x("Pedido_Expedicao") = umPedido_Expedicao.Pedido_Expedicao)
                        If (drCaixas.Count > 0) Then
                            Using dtCaixas As DataTable = drCaixas.CopyToDataTable
                                Dim caixas As List(Of clsCaixa) = getLista(Of clsCaixa)(dtCaixas)
                                If (Not umPedido_Expedicao.LocalizadorNCaixas Is Nothing AndAlso Not caixas Is Nothing) Then
                                    For Each umLocalizadorNCaixas In umPedido_Expedicao.LocalizadorNCaixas
                                        umLocalizadorNCaixas.Caixas = caixas.Where(Function(caixa) caixa.Localizador.ToLower = umLocalizadorNCaixas.Localizador.ToLower And caixa.PedidoCliente.ToLower = umLocalizadorNCaixas.PedidoCliente.ToLower).ToList
                                    Next
                                End If
                            End Using
                        End If
                    End If

                Next
            End If
        End Using
        Return output
    End Function

    ''' <summary>
    ''' Returns the raw DataSet of PedidoExpedicaoReport for one request, with every result set it
    ''' yields; the caller owns and disposes it.
    ''' </summary>
    Public Function Report(Pedido_Expedicao As Guid) As DataSet
        ' get a datatable from db
        Dim ds As New DataSet
        Using cnn As New SqlConnection(StringCnn)
            cnn.Open()
            Using da As New SqlDataAdapter("PedidoExpedicaoReport", cnn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.Parameters.AddWithValue("@Pedido_Expedicao", Pedido_Expedicao)
                da.Fill(ds)
                cnn.Close()
            End Using
        End Using

        Return ds
    End Function

#End Region

    ''' <summary>
    ''' Registers a scanned box by barcode against a request and waybill, then reloads the box
    ''' through dalCaixas. The procedure's first result column is taken as the box Guid; when it
    ''' returns no rows, ExecuteScalar gives Nothing and the method returns Nothing without the
    ''' second lookup.
    ''' </summary>
    Public Function RegistarCaixa(PedidoExpedicao As Guid, Barcode As String, Carta_Porte As String) As clsCaixa
        Dim caixa As Guid? = Nothing

        Using cnn As New SqlConnection(StringCnn)
            cnn.Open()
            Using cmd As New SqlCommand("RegistarPedidoExpedicaoCaixa", cnn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Pedido_Expedicao", PedidoExpedicao)
                cmd.Parameters.AddWithValue("@Barcode", Barcode)
                cmd.Parameters.AddWithValue("@Carta_Porte", Carta_Porte)
                Caixa = cmd.ExecuteScalar
                cnn.Close()
            End Using
        End Using
        If Caixa Is Nothing Then Return Nothing
        Dim DalCaixa As dalCaixas = dalCaixas.GetInstance
        ' The second lookup runs after this connection is closed, through dalCaixas.Ficha.
        Return DalCaixa.Ficha(Caixa)
    End Function

    ''' <summary>
    ''' Links a request to a waybill on the caller's open connection and transaction; committing or
    ''' rolling back and closing the connection are the caller's job.
    ''' </summary>
    Public Sub RegistarExpedicao(PedidoExpedicao As Guid, Carta_Porte As Guid, cnn As System.Data.SqlClient.SqlConnection, trans As System.Data.SqlClient.SqlTransaction)
        Using cmd As New SqlCommand("RegistarPedidoExpedicaoCartaPorte", cnn, trans)
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.AddWithValue("@Pedido_Expedicao", PedidoExpedicao)
            cmd.Parameters.AddWithValue("@Carta_Porte", Carta_Porte)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Counts requests that have no shipment yet; when the procedure yields no row, or text that is
    ''' not an integer, TryParse fails and 0 is returned.
    ''' </summary>
    Public Function NumeroPedidosSemExpedicao() As Integer
        Dim output As Integer
        Using cnn As New SqlConnection(StringCnn)
            cnn.Open()
            Using cmd As New SqlCommand("NumeroPedidosSemExpedicao", cnn)
                cmd.CommandType = CommandType.StoredProcedure
                Integer.TryParse(CStr(cmd.ExecuteScalar), output)
                cnn.Close()

            End Using
        End Using
        Return output
    End Function

    ''' <summary>
    ''' Fetches, for one client, the request, waybill and box rows that the procedure reports as not
    ''' yet sent, mapped to PedidosExpedicaoCartaPorteCaixas.
    ''' </summary>
    Public Function getPedidosExpedicaoNotSend(Cliente As String) As List(Of Classes.Logistica.PedidosExpedicaoCartaPorteCaixas)
        Dim output As New List(Of Classes.Logistica.PedidosExpedicaoCartaPorteCaixas)
        ' get a datatable from db
        Using dt As New DataTable

            Using cnn As New SqlConnection(StringCnn)
                cnn.Open()
                Using da As New SqlDataAdapter("getPedidosExpedicaoNotSend", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Cliente", Cliente)
                    da.Fill(dt)
                    cnn.Close()
                End Using
            End Using

            If Not dt Is Nothing Then output = getLista(Of Classes.Logistica.PedidosExpedicaoCartaPorteCaixas)(dt)
        End Using
        Return output
    End Function

    ''' <summary>
    ''' Marks a client's requests as sent by passing their keys as one XML string. Keys are
    ''' converted to strings and de-duplicated first, so keys g1, g2, g1 become
    ''' "&lt;PedidosExpedicao&gt;&lt;PedidoExpedicao&gt;g1&lt;/PedidoExpedicao&gt;&lt;PedidoExpedicao&gt;g2&lt;/PedidoExpedicao&gt;&lt;/PedidosExpedicao&gt;".
    ''' An empty list yields a single empty PedidoExpedicao element.
    ''' </summary>
    Public Sub setPedidosExpedicaoSendData(Cliente As String, PedidosExpedicao As List(Of Guid))
        ' send information to DB
        Using cnn As New SqlConnection(StringCnn)
            cnn.Open()
            Using cmd As New SqlCommand("setPedidosExpedicaoSendData", cnn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Cliente", Cliente)
                cmd.Parameters.AddWithValue("@PedidosExpedicao", "<PedidosExpedicao><PedidoExpedicao>" & String.Join("</PedidoExpedicao><PedidoExpedicao>", PedidosExpedicao.Select(Function(x) Convert.ToString(x)).Distinct.ToArray) & "</PedidoExpedicao></PedidosExpedicao>")
                cmd.ExecuteNonQuery()
                cnn.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Fetches the status records of one client that the procedure reports as not yet sent; pairs
    ''' with setEstadosSendData, which marks them afterwards.
    ''' </summary>
    Public Function getEstadosNotSend(Cliente As String) As List(Of Classes.Logistica.PedidoExpedicaoEstado)
        Dim output As New List(Of Classes.Logistica.PedidoExpedicaoEstado)
        ' get a datatable from db
        Using dt As New DataTable

            Using cnn As New SqlConnection(StringCnn)
                cnn.Open()
                Using da As New SqlDataAdapter("getEstadosNotSend", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Cliente", Cliente)
                    da.Fill(dt)
                    cnn.Close()
                End Using
            End Using

            If Not dt Is Nothing Then output = getLista(Of Classes.Logistica.PedidoExpedicaoEstado)(dt)
        End Using
        Return output
    End Function

    ''' <summary>
    ''' Marks status records as sent by passing their IDs as
    ''' "&lt;Estados&gt;&lt;Estado&gt;id&lt;/Estado&gt;...&lt;/Estados&gt;"; unlike
    ''' setPedidosExpedicaoSendData, the IDs are not de-duplicated and no client is passed.
    ''' </summary>
    Public Sub setEstadosSendData(Estados As List(Of PedidoExpedicaoEstado))
        ' send information to DB
        Using cnn As New SqlConnection(StringCnn)
            cnn.Open()
            Using cmd As New SqlCommand("setEstadosSendData", cnn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Estados", "<Estados><Estado>" & String.Join("</Estado><Estado>", Estados.Select(Function(x) x.ID).ToArray) & "</Estado></Estados>")
                cmd.ExecuteNonQuery()
                cnn.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Builds a client's request history for a period, optionally filtered by company and services,
    ''' with each request's boxes attached. Table 0 holds the requests and table 1 the boxes, keyed
    ''' by Pedido_Expedicao; Nothing is returned when table 0 maps to Nothing.
    ''' </summary>
    Public Function Historico(Cliente As String, Inicio As Date, Fim As Date, Empresa As String, Servicos As List(Of String)) As List(Of PedidoExpedicaoHistorico)
        Using ds As New DataSet
            Using cnn As New SqlConnection(StringCnn)
                cnn.Open()
                Using da As New SqlDataAdapter("PedidosExpedicaoClienteHistorico", cnn)
                    Dim strServicos = ""
                    ' Services become
                    ' "<Servicos><Servico>a</Servico><Servico>b</Servico></Servicos>" for
                    ' ["a","b"]; a Nothing or empty list leaves the string as "", which then goes
                    ' through NullValueDB.
                    If (Not Servicos Is Nothing AndAlso Servicos.Count > 0) Then
                        strServicos = $"<Servicos><Servico>{String.Join("</Servico><Servico>", Servicos.ToArray)}</Servico></Servicos>"
                    End If

                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Cliente", Cliente)
                    da.SelectCommand.Parameters.AddWithValue("@Inicio", Inicio)
                    da.SelectCommand.Parameters.AddWithValue("@Fim", Fim)
                    da.SelectCommand.Parameters.AddWithValue("@Empresa", NullValueDB(Empresa))
                    da.SelectCommand.Parameters.AddWithValue("@Servico", NullValueDB(strServicos))
                    da.Fill(ds)
                    cnn.Close()
                End Using
            End Using


            If Not ds Is Nothing Then
                Dim pedidos = getLista(Of PedidoExpedicaoHistorico)(ds.Tables(0))
                If Not pedidos Is Nothing Then
                    'Inserir Caixas
                    pedidos.ForEach(Sub(Pedido)
                                        ' Boxes are picked with a DataTable.Select filter that
                                        ' compares Pedido_Expedicao to the request key written as
                                        ' a quoted Guid string.
                                        Dim rowsCaixas As DataRow() = ds.Tables(1).Select($"Pedido_Expedicao = '{Pedido.Pedido_Expedicao}'")
                                        ' When no boxes match, the empty Clone of table 1 (same
                                        ' columns, no rows) replaces CopyToDataTable, which throws
                                        ' on an empty array, so the request gets a box list from
                                        ' getLista instead of an exception.
                                        Pedido.Caixas = getLista(Of clsCaixa)(If(rowsCaixas.Length > 0, rowsCaixas.CopyToDataTable, ds.Tables(1).Clone))
                                    End Sub)
                    Return pedidos
                End If
            End If
        End Using
        Return Nothing
    End Function


    ''' <summary>
    ''' Looks up the request number for a client's reference; 0 means no match or a result that does
    ''' not parse as a Long.
    ''' </summary>
    Public Function getPedidoExpedicaoReferencia(Cliente As String, Referencia As String) As Long
        Dim output As Long = 0
        Using cnn As New SqlConnection(StringCnn)
            cnn.Open()
            Using cmd As New SqlCommand("getPedidoExpedicaoReferencia", cnn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Cliente", Cliente)
                cmd.Parameters.AddWithValue("@Referencia", Referencia)
                Long.TryParse(CStr(cmd.ExecuteScalar), output)
                cmd.ExecuteScalar()
                cnn.Close()
            End Using
        End Using
        Return output
    End Function
    ''' <summary>
    ''' Returns the next request code from getPedidoExpedicaoNextCod; the scalar result is converted
    ''' implicitly to Long on return.
    ''' </summary>
    Public Function NextCode() As Long
        Using cnn As New SqlConnection(StringCnn)
            cnn.Open()
            Using cmd As New SqlCommand("getPedidoExpedicaoNextCod", cnn)
                cmd.CommandType = CommandType.StoredProcedure
                Return cmd.ExecuteScalar
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Closes an incomplete request through FinalizarPedidosExpedicaoIncompletos, recording the
    ''' operator; it runs on its own connection with no transaction.
    ''' </summary>
    Public Sub Finalizar(PedidoExpedicao As Guid, Operador As String)
        Using cnn As New SqlConnection(StringCnn)
            cnn.Open()
            Using cmd As New SqlCommand("FinalizarPedidosExpedicaoIncompletos", cnn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Pedido_Expedicao", PedidoExpedicao)
                cmd.Parameters.AddWithValue("@Operador", Operador)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Creates requests in bulk by serializing the whole PedidoExpedicaoAutomatico object with
    ''' TextFormatHelper.SerializeObject into one procedure parameter. Table 0 returns the keys of
    ''' the requests created and table 1 the errors, both copied into the returned object.
    ''' </summary>
    Public Function InserirPedidoExpedicaoAutomatico(umPedido As Classes.Logistica.PedidoExpedicaoAutomatico) As Classes.Logistica.PedidoExpedicaoAutomaticoReturn
        Dim PEReturn As New Classes.Logistica.PedidoExpedicaoAutomaticoReturn
        ' get a datatable from db
        Using ds As New DataSet

            Using cnn As New SqlConnection(StringCnn)
                cnn.Open()

                Using da As New SqlDataAdapter("InserirPedidoExpedicaoAutomatico", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@umPedido", TextFormatHelper.SerializeObject(Of Classes.Logistica.PedidoExpedicaoAutomatico)(umPedido))
                    da.Fill(ds)
                    cnn.Close()
                End Using
            End Using


            With PEReturn
                ' Each key arrives as a column value and is parsed from its string form into a
                ' Guid, so a row whose value is not a Guid string makes the Guid constructor
                ' throw.
                .Pedidos = (From row As Object In ds.Tables(0).Rows
                                Select New Guid(row("Pedido_Expedicao").ToString)).ToList
                .Erros = getLista(Of PedidoExpedicaoAutomaticoErros)(ds.Tables(1))
            End With
        End Using
        Return PEReturn
    End Function

End Class
End Namespace
