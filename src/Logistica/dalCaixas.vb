' Calls SQL Server stored procedures to create, update, delete and query warehouse boxes, their
' logistic positions, packing lists and client-order links. Each data method opens its own
' SqlConnection from DALConn.StringCnn, runs one stored procedure (once per item in the list
' overloads) and maps the returned DataTable rows into clsCaixa and related result objects. Only
' the list overloads of Inserir and Eliminar group their calls in a transaction. Values that are
' lists, such as packing lists or barcode/order pairs, are packed here into one escaped XML string
' per call. A shared instance is handed out by GetInstance, although the public constructor also
' allows separate instances.
Imports Classes.Logistica
Imports DAL.Logistica
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Namespace Logistica
    Public Class dalCaixas
        Inherits dalBase

        ''' <summary>
        ''' Holds the shared instance. It is created lazily by GetInstance and then kept for the
        ''' life of the application domain.
        ''' </summary>
        Private Shared MinhaInstancia As dalCaixas

        ''' <summary>
        ''' Returns the shared instance. The first call creates it, and every later call returns
        ''' that same object.
        ''' </summary>
        Public Shared Function GetInstance() As dalCaixas
            If (MinhaInstancia Is Nothing) Then
                MinhaInstancia = New dalCaixas()
            End If
            Return MinhaInstancia
        End Function

        Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Inserts every box in the list inside one transaction, so the batch either succeeds as a
        ''' whole or leaves no rows behind. Each item receives the barcode returned by
        ''' Inserir_Caixa. The items are changed in place, so ByRef is not needed for the caller to
        ''' see the new BarCode values.
        ''' </summary>
        Public Sub Inserir(ByRef Lista As List(Of clsCaixa))
            ' The connection must be open before BeginTransaction can be called on it.
            Using conn As New SqlConnection(DALConn.StringCnn)
                conn.Open()
                Using trans As SqlTransaction = conn.BeginTransaction

                    For Each item In Lista

                        ' Each command is bound to the open transaction. SqlClient rejects a
                        ' command that runs on a connection with a pending transaction unless that
                        ' command is given the transaction.
                        Using cmdSQL As New SqlCommand("Inserir_Caixa", conn, trans)

                            cmdSQL.CommandType = CommandType.StoredProcedure
                            ' Keep this parameter mapping in step with the single-box Inserir
                            ' overload, which sends the same ten parameters.
                            cmdSQL.Parameters.AddWithValue("@Cliente", DALConn.NullValueDB(item.Cliente))
                            cmdSQL.Parameters.AddWithValue("@Localizador", DALConn.NullValueDB(item.Localizador))
                            ' A position object whose code is Nothing or empty is sent as DBNull,
                            ' just as a missing object is. For example, Posicao_Logistica = "" is
                            ' stored as NULL, not as an empty string.
                            cmdSQL.Parameters.AddWithValue("@Posicao_Logistica", If(item.Posicao_Logistica IsNot Nothing AndAlso Not String.IsNullOrEmpty(item.Posicao_Logistica.Posicao_Logistica), item.Posicao_Logistica.Posicao_Logistica, DBNull.Value))
                            cmdSQL.Parameters.AddWithValue("@Encomenda", DALConn.NullValueDB(item.Encomenda))
                            cmdSQL.Parameters.AddWithValue("@Fornecedor", DALConn.NullValueDB(item.Fornecedor))
                            ' Only the Codigo of the final-client address is stored. A missing
                            ' address or an empty code both become DBNull.
                            cmdSQL.Parameters.AddWithValue("@Cliente_Final", If(item.Cliente_Final IsNot Nothing AndAlso Not String.IsNullOrEmpty(item.Cliente_Final.Codigo), item.Cliente_Final.Codigo, DBNull.Value))
                            cmdSQL.Parameters.AddWithValue("@Palete", DALConn.NullValueDB(item.Palete))
                            cmdSQL.Parameters.AddWithValue("@PackingList", DALConn.NullValueDB(item.PackingList))
                            ' PedidoCliente and Itens are sent as an empty string, never DBNull,
                            ' when they are Nothing or empty.
                            cmdSQL.Parameters.AddWithValue("@PedidoCliente", If(String.IsNullOrEmpty(item.PedidoCliente), "", item.PedidoCliente))
                            cmdSQL.Parameters.AddWithValue("@Itens", If(String.IsNullOrEmpty(item.Itens), "", item.Itens))

                            ' ExecuteScalar returns the first column of the first row produced by
                            ' the procedure. That value becomes the box's barcode through a
                            ' late-bound conversion.
                            item.BarCode = cmdSQL.ExecuteScalar

                        End Using

                    Next

                    ' Commit is reached only when every insert has succeeded. If an exception
                    ' occurs earlier, the transaction is disposed without commit and rolls back,
                    ' but the BarCode values already written onto earlier items stay set in
                    ' memory.
                    trans.Commit()
                    conn.Close()

                End Using
            End Using

        End Sub

        ''' <summary>
        ''' Inserts a single box without a transaction. It uses the same parameter rules as the list
        ''' overload and writes the returned barcode back onto umaCaixa.
        ''' </summary>
        Public Sub Inserir(ByRef umaCaixa As clsCaixa)

            Using conn As New SqlConnection(DALConn.StringCnn)
                conn.Open()

                Using cmdSQL As New SqlCommand("Inserir_Caixa", conn)
                    cmdSQL.CommandType = CommandType.StoredProcedure
                    cmdSQL.Parameters.AddWithValue("@Cliente", DALConn.NullValueDB(umaCaixa.Cliente))
                    cmdSQL.Parameters.AddWithValue("@Localizador", DALConn.NullValueDB(umaCaixa.Localizador))
                    cmdSQL.Parameters.AddWithValue("@Posicao_Logistica", If(umaCaixa.Posicao_Logistica IsNot Nothing AndAlso Not String.IsNullOrEmpty(umaCaixa.Posicao_Logistica.Posicao_Logistica), umaCaixa.Posicao_Logistica.Posicao_Logistica, DBNull.Value))
                    cmdSQL.Parameters.AddWithValue("@Encomenda", DALConn.NullValueDB(umaCaixa.Encomenda))
                    cmdSQL.Parameters.AddWithValue("@Fornecedor", DALConn.NullValueDB(umaCaixa.Fornecedor))
                    cmdSQL.Parameters.AddWithValue("@Cliente_Final", If(umaCaixa.Cliente_Final IsNot Nothing AndAlso Not String.IsNullOrEmpty(umaCaixa.Cliente_Final.Codigo), umaCaixa.Cliente_Final.Codigo, DBNull.Value))
                    cmdSQL.Parameters.AddWithValue("@Palete", DALConn.NullValueDB(umaCaixa.Palete))
                    cmdSQL.Parameters.AddWithValue("@PackingList", DALConn.NullValueDB(umaCaixa.PackingList))
                    cmdSQL.Parameters.AddWithValue("@PedidoCliente", If(String.IsNullOrEmpty(umaCaixa.PedidoCliente), "", umaCaixa.PedidoCliente))
                    cmdSQL.Parameters.AddWithValue("@Itens", If(String.IsNullOrEmpty(umaCaixa.Itens), "", umaCaixa.Itens))

                    ' The first column of the procedure's first result row becomes the new box's
                    ' barcode.
                    umaCaixa.BarCode = cmdSQL.ExecuteScalar

                    conn.Close()
                End Using
            End Using

        End Sub

        ''' <summary>
        ''' Deletes one box by its Guid with Eliminar_Caixa, on a connection of its own that is
        ''' opened and closed inside this call.
        ''' </summary>
        Public Sub Eliminar(ByVal Caixa As Guid,
                            Optional ByRef conn As SqlConnection = Nothing, Optional ByRef trans As SqlTransaction = Nothing)

            Using cn As New SqlConnection(DALConn.StringCnn)
                cn.Open()

                Using cmdSQL As New SqlCommand("Eliminar_Caixa", cn)
                    cmdSQL.CommandType = CommandType.StoredProcedure
                    cmdSQL.Parameters.AddWithValue("@Caixa", Caixa)
                    cmdSQL.ExecuteNonQuery()
                    cn.Close()
                End Using
            End Using

        End Sub

        ''' <summary>
        ''' Deletes every Guid in the list inside one transaction. If any delete throws, none of
        ''' them are kept. An empty list opens and commits a transaction that contains no commands.
        ''' </summary>
        Public Sub Eliminar(ByRef Lista As List(Of Guid))

            Using conn As New SqlConnection(DALConn.StringCnn)
                conn.Open()
                Using trans As SqlTransaction = conn.BeginTransaction

                    For Each item In Lista

                        Using cmdSQL As New SqlCommand("Eliminar_Caixa", conn, trans)
                            cmdSQL.CommandType = CommandType.StoredProcedure
                            cmdSQL.Parameters.AddWithValue("@Caixa", item)
                            cmdSQL.ExecuteNonQuery()

                        End Using
                    Next

                    ' Commit runs only after all deletes succeed. Disposing an uncommitted
                    ' transaction rolls back the deletes already executed.
                    trans.Commit()
                    conn.Close()

                End Using
            End Using

        End Sub

        ''' <summary>
        ''' Rewrites every stored column of an existing box, identified by umaCaixa.Caixa, including
        ''' Numero, Data_Entrada and Observacoes, which the inserts do not send.
        ''' </summary>
        Public Sub Alterar(ByVal umaCaixa As clsCaixa,
                          Optional ByRef conn As SqlConnection = Nothing, Optional ByRef trans As SqlTransaction = Nothing)

            Using cn As New SqlConnection(DALConn.StringCnn)
                cn.Open()

                Using cmdSQL As New SqlCommand("Alterar_Caixa", cn)
                    cmdSQL.CommandType = CommandType.StoredProcedure
                    cmdSQL.Parameters.AddWithValue("@Caixa", umaCaixa.Caixa)
                    cmdSQL.Parameters.AddWithValue("@Cliente", If(Not String.IsNullOrEmpty(umaCaixa.Cliente), umaCaixa.Cliente, DBNull.Value))
                    cmdSQL.Parameters.AddWithValue("@Localizador", If(Not String.IsNullOrEmpty(umaCaixa.Localizador), umaCaixa.Localizador, DBNull.Value))
                    cmdSQL.Parameters.AddWithValue("@Numero", umaCaixa.Numero)
                    ' Unlike Inserir, this checks only that the position object exists, so an
                    ' empty position code is passed through as it is instead of being turned into
                    ' DBNull.
                    cmdSQL.Parameters.AddWithValue("@Posicao_Logistica", If(umaCaixa.Posicao_Logistica IsNot Nothing, umaCaixa.Posicao_Logistica.Posicao_Logistica, DBNull.Value))
                    cmdSQL.Parameters.AddWithValue("@Data_Entrada", umaCaixa.Data_Entrada)
                    ' A box with no exit date sends DBNull, which clears any stored Data_Saida.
                    cmdSQL.Parameters.AddWithValue("@Data_Saida", If(umaCaixa.Data_Saida Is Nothing, DBNull.Value, umaCaixa.Data_Saida))
                    cmdSQL.Parameters.AddWithValue("@Encomenda", If(Not String.IsNullOrEmpty(umaCaixa.Encomenda), umaCaixa.Encomenda, DBNull.Value))
                    cmdSQL.Parameters.AddWithValue("@Fornecedor", If(Not String.IsNullOrEmpty(umaCaixa.Fornecedor), umaCaixa.Fornecedor, DBNull.Value))
                    ' As with the position, only the presence of the address object is tested. Its
                    ' Codigo goes to the procedure unchanged.
                    cmdSQL.Parameters.AddWithValue("@Cliente_Final", If(umaCaixa.Cliente_Final IsNot Nothing, umaCaixa.Cliente_Final.Codigo, DBNull.Value))
                    cmdSQL.Parameters.AddWithValue("@Palete", DALConn.NullValueDB(umaCaixa.Palete))
                    cmdSQL.Parameters.AddWithValue("@PackingList", DALConn.NullValueDB(umaCaixa.PackingList))
                    ' PedidoCliente and Itens are sent as empty strings when unset, so an update
                    ' never writes NULL into these two columns.
                    cmdSQL.Parameters.AddWithValue("@PedidoCliente", If(String.IsNullOrEmpty(umaCaixa.PedidoCliente), "", umaCaixa.PedidoCliente))
                    cmdSQL.Parameters.AddWithValue("@Observacoes", DALConn.NullValueDB(umaCaixa.Observacoes))
                    cmdSQL.Parameters.AddWithValue("@Itens", If(String.IsNullOrEmpty(umaCaixa.Itens), "", umaCaixa.Itens))
                    cmdSQL.ExecuteNonQuery()

                    cn.Close()
                End Using

            End Using

        End Sub

        ''' <summary>
        ''' Returns one localizer string per row produced by verClienteLocalizadores for the client,
        ''' with the Saidas flag passed through to the procedure. Rows are kept in order and no
        ''' de-duplication happens here.
        ''' </summary>
        Public Function getClienteLocalizadores(ByVal Cliente As String, ByVal Saidas As Boolean, Optional ByRef conn As SqlConnection = Nothing) As List(Of String)
            Dim lista As List(Of String) = Nothing
            Using dt As New DataTable
                Using cn = New SqlConnection(DALConn.StringCnn)
                    cn.Open()

                    Using da As New SqlDataAdapter("verClienteLocalizadores", cn)
                        da.SelectCommand.CommandType = CommandType.StoredProcedure
                        da.SelectCommand.Parameters.AddWithValue("@Cliente", DALConn.NullValueDB(Cliente))
                        da.SelectCommand.Parameters.AddWithValue("@Saidas", Saidas)

                        da.Fill(dt)
                        cn.Close()

                    End Using

                End Using

                If dt IsNot Nothing Then
                    ' Each row's Localizador column is passed through DALConn.NullValue and then
                    ' cast to String.
                    lista = dt.AsEnumerable.Select(Function(x) CType(DALConn.NullValue(x("Localizador")), String)).ToList
                End If


            End Using

            Return lista

        End Function

        ''' <summary>
        ''' Same pattern as getClienteLocalizadores, but it reads the PedidoCliente column produced
        ''' by verClientePedidosCliente.
        ''' </summary>
        Public Function getClientePedidos(ByVal Cliente As String, ByVal Saidas As Boolean, Optional ByRef conn As SqlConnection = Nothing) As List(Of String)
            Dim lista As List(Of String) = Nothing
            Using dt As New DataTable
                Using cn = New SqlConnection(DALConn.StringCnn)
                    cn.Open()

                    Using da As New SqlDataAdapter("verClientePedidosCliente", cn)
                        da.SelectCommand.CommandType = CommandType.StoredProcedure
                        da.SelectCommand.Parameters.AddWithValue("@Cliente", DALConn.NullValueDB(Cliente))
                        da.SelectCommand.Parameters.AddWithValue("@Saidas", Saidas)

                        da.Fill(dt)
                        cn.Close()

                    End Using

                End Using

                If dt IsNot Nothing Then
                    lista = dt.AsEnumerable.Select(Function(x) CType(DALConn.NullValue(x("PedidoCliente")), String)).ToList
                End If


            End Using

            Return lista

        End Function

        ''' <summary>
        ''' Same pattern as getClienteLocalizadores, but it reads the PackingList column produced by
        ''' verClientePackingLists.
        ''' </summary>
        Public Function getClientePackingLists(ByVal Cliente As String, ByVal Saidas As Boolean, Optional ByRef conn As SqlConnection = Nothing) As List(Of String)
            Dim lista As List(Of String) = Nothing
            Using dt As New DataTable
                Using cn = New SqlConnection(DALConn.StringCnn)
                    cn.Open()

                    Using da As New SqlDataAdapter("verClientePackingLists", cn)
                        da.SelectCommand.CommandType = CommandType.StoredProcedure
                        da.SelectCommand.Parameters.AddWithValue("@Cliente", DALConn.NullValueDB(Cliente))
                        da.SelectCommand.Parameters.AddWithValue("@Saidas", Saidas)

                        da.Fill(dt)
                        cn.Close()

                    End Using

                End Using

                If dt IsNot Nothing Then
                    lista = dt.AsEnumerable.Select(Function(x) CType(DALConn.NullValue(x("PackingList")), String)).ToList
                End If


            End Using

            Return lista

        End Function

        ''' <summary>
        ''' Lists the PackingList values that getClientePackingListEntradaCaixas returns for the
        ''' client. No Saidas filter is passed.
        ''' </summary>
        Public Function getClientePackingListEntradaCaixas(ByVal Cliente As String) As List(Of String)
            Dim lista As List(Of String) = Nothing
            Using dt As New DataTable
                Using conn = New SqlConnection(DALConn.StringCnn)
                    conn.Open()

                    Using da As New SqlDataAdapter("getClientePackingListEntradaCaixas", conn)
                        da.SelectCommand.CommandType = CommandType.StoredProcedure
                        da.SelectCommand.Parameters.AddWithValue("@Cliente", DALConn.NullValueDB(Cliente))

                        da.Fill(dt)
                        conn.Close()

                    End Using

                End Using

                If dt IsNot Nothing Then
                    lista = dt.AsEnumerable.Select(Function(x) CType(DALConn.NullValue(x("PackingList")), String)).ToList
                End If


            End Using

            Return lista

        End Function

        ''' <summary>
        ''' Runs ver_Caixas with every filter and turns the flat rows into a three-level tree: one
        ''' group per client, one group per localizer inside it, and the boxes inside each
        ''' localizer. The result is an empty list when no rows come back.
        ''' </summary>
        Public Function getClientesLocalizadorCaixas(Cliente As String, Localizador As String, PedidoCliente As String, PackingList As String, Saidas As Boolean, DataInicio As Date?, DataFim As Date?, Pesquisa As String,
                                           Optional ByRef conn As SqlConnection = Nothing) As List(Of clsClienteLocalizadores)
            Dim result = New List(Of clsClienteLocalizadores)

            Using dt As New DataTable
                Using cn = New SqlConnection(DALConn.StringCnn)
                    cn.Open()

                    Using da As New SqlDataAdapter("ver_Caixas", cn)
                        da.SelectCommand.CommandType = CommandType.StoredProcedure
                        da.SelectCommand.Parameters.AddWithValue("@Cliente", DALConn.NullValueDB(Cliente))
                        da.SelectCommand.Parameters.AddWithValue("@Localizador", DALConn.NullValueDB(Localizador))
                        da.SelectCommand.Parameters.AddWithValue("@PedidoCliente", DALConn.NullValueDB(PedidoCliente))
                        da.SelectCommand.Parameters.AddWithValue("@PackingList", DALConn.NullValueDB(PackingList))
                        da.SelectCommand.Parameters.AddWithValue("@Saidas", Saidas)
                        da.SelectCommand.Parameters.AddWithValue("@Pesquisa", DALConn.NullValueDB(Pesquisa))
                        ' The date range is sent only when Saidas is True. For example, Saidas =
                        ' False with DataInicio set still sends DBNull for both @DataInicio and
                        ' @DataFim.
                        da.SelectCommand.Parameters.AddWithValue("@DataInicio", If(DataInicio.HasValue AndAlso Saidas, DataInicio, DBNull.Value))
                        da.SelectCommand.Parameters.AddWithValue("@DataFim", If(DataFim.HasValue AndAlso Saidas, DataFim, DBNull.Value))
                        da.Fill(dt)
                        cn.Close()

                    End Using

                End Using

                If dt IsNot Nothing Then


                    ' Builds the client groups from the distinct Cliente values. Each group is
                    ' added to the result before it is filled.
                    Dim ClientesList = dt.Rows.Cast(Of Object)().[Select](Function(x) DALConn.NullValue(x("Cliente"))).Distinct.ToList
                    For Each clienteCodigo As String In ClientesList
                        Dim ClienteLocalizadores As New clsClienteLocalizadores
                        result.Add(ClienteLocalizadores)
                        ClienteLocalizadores.Cliente = clienteCodigo


                        ' Localizers are upper-cased before Distinct, so "ab" and "AB" for the
                        ' same client merge into one group named "AB". All rows are scanned again
                        ' for each client.
                        Dim LocalizadoresList = dt.Rows.Cast(Of Object)().Where(Function(x) DALConn.NullValue(x("Cliente")) = clienteCodigo).[Select](Function(x) DALConn.NullValue(x("Localizador")).ToString.ToUpper).Distinct.ToList
                        For Each localizadorCodigo As String In LocalizadoresList
                            Dim LocalizadorCaixas As New clsLocalizadorCaixas
                            ClienteLocalizadores.Localizadores.Add(LocalizadorCaixas)
                            LocalizadorCaixas.Localizador = localizadorCodigo

                            ' Boxes are collected by the same upper-cased comparison. For example,
                            ' rows (C1, "ab"), (C1, "AB") and (C1, "cd") give client C1 a group
                            ' "AB" with 2 boxes and a group "CD" with 1. Each box still keeps its
                            ' own stored casing in Localizador.
                            Dim localizadorCaixasList = dt.Rows.Cast(Of Object)().Where(Function(x) DALConn.NullValue(x("Cliente")) = clienteCodigo And DALConn.NullValue(x("Localizador")).ToString.ToUpper = localizadorCodigo).ToList
                            For Each localizadorCaixa As DataRow In localizadorCaixasList
                                Dim umaCaixa As New clsCaixa
                                umaCaixa.Caixa = DALConn.NullValue(localizadorCaixa("Caixa"))
                                umaCaixa.Cliente = DALConn.NullValue(localizadorCaixa("Cliente"))
                                ' The client name is taken from each box row in turn, so the value
                                ' from the last row processed stays on the group.
                                ClienteLocalizadores.Nome = DALConn.NullValue(localizadorCaixa("ClienteNome"))
                                umaCaixa.Localizador = DALConn.NullValue(localizadorCaixa("Localizador"))
                                umaCaixa.Numero = DALConn.NullValue(localizadorCaixa("Numero"))
                                ' A position object is created only when the row has a position
                                ' code. Its Descricao comes from the same row.
                                If localizadorCaixa("Posicao_Logistica") IsNot DBNull.Value Then
                                    umaCaixa.Posicao_Logistica = New clsPosicao_Logistica With {.Posicao_Logistica = CType(localizadorCaixa("Posicao_Logistica"), String), .Descricao = CType(DALConn.NullValue(localizadorCaixa("Descricao")), String)}
                                End If
                                umaCaixa.Data_Entrada = DALConn.NullValue(localizadorCaixa("Data_Entrada"))
                                umaCaixa.Data_Saida = DALConn.NullValue(localizadorCaixa("Data_Saida"))
                                umaCaixa.Encomenda = DALConn.NullValue(localizadorCaixa("Encomenda"))
                                umaCaixa.Fornecedor = DALConn.NullValue(localizadorCaixa("Fornecedor"))
                                ' The raw final-client code is always copied to CodClienteFinal.
                                ' The full address object is built from this same row only when
                                ' that column is not DBNull.
                                umaCaixa.CodClienteFinal = DALConn.NullValue(localizadorCaixa("Cliente_Final"))
                                If localizadorCaixa("Cliente_Final") IsNot DBNull.Value Then
                                    umaCaixa.Cliente_Final = dalEnderecos.Load(localizadorCaixa, "")
                                End If
                                umaCaixa.Palete = DALConn.NullValue(localizadorCaixa("Palete"))
                                umaCaixa.PackingList = DALConn.NullValue(localizadorCaixa("PackingList"))
                                umaCaixa.BarCode = DALConn.NullValue(localizadorCaixa("BarCode"))
                                umaCaixa.PedidoCliente = DALConn.NullValue(localizadorCaixa("PedidoCliente"))
                                umaCaixa.Observacoes = DALConn.NullValue(localizadorCaixa("Observacoes"))
                                umaCaixa.PedidoExpedicao = DALConn.NullValue(localizadorCaixa("PedidoExpedicao"))
                                umaCaixa.PedidoExpedicaoReferencia = DALConn.NullValue(localizadorCaixa("PedidoExpedicaoReferencia"))
                                umaCaixa.Itens = DALConn.NullValue(localizadorCaixa("Itens"))
                                umaCaixa.DataPicagem = DALConn.NullValue(localizadorCaixa("DataPicagem"))
                                LocalizadorCaixas.Caixas.Add(umaCaixa)
                            Next

                        Next

                    Next

                End If

            End Using


            Return result
        End Function

        Public Function Lista(ByVal Cliente As String, ByVal Localizador As String,
                              Optional ByRef conn As SqlConnection = Nothing) As List(Of clsCaixa)

            Dim caixas As New List(Of clsCaixa)
            Using dt As New DataTable
                Using cn = New SqlConnection(DALConn.StringCnn)
                    cn.Open()

                    Using da As New SqlDataAdapter("ver_Caixas", cn)
                        da.SelectCommand.CommandType = CommandType.StoredProcedure
                        da.SelectCommand.Parameters.AddWithValue("@Cliente", DALConn.NullValueDB(Cliente))
                        da.SelectCommand.Parameters.AddWithValue("@Localizador", DALConn.NullValueDB(Localizador))

                        da.Fill(dt)
                        cn.Close()

                    End Using

                End Using

                If dt IsNot Nothing Then
                    For Each dr As DataRow In dt.Rows
                        Dim umaCaixa As New clsCaixa

                        umaCaixa.Caixa = DALConn.NullValue(dr("Caixa"))
                        umaCaixa.Cliente = DALConn.NullValue(dr("Cliente"))
                        umaCaixa.ClienteNome = DALConn.NullValue(dr("ClienteNome"))
                        umaCaixa.Localizador = DALConn.NullValue(dr("Localizador"))
                        umaCaixa.Numero = DALConn.NullValue(dr("Numero"))
                        ' The position object and the final-client address are built only for
                        ' non-null columns, so boxes without them keep these properties unset.
                        If dr("Posicao_Logistica") IsNot DBNull.Value Then
                            umaCaixa.Posicao_Logistica = New clsPosicao_Logistica With {.Posicao_Logistica = CType(dr("Posicao_Logistica"), String), .Descricao = CType(DALConn.NullValue(dr("Descricao")), String)}
                        End If
                        umaCaixa.Data_Entrada = DALConn.NullValue(dr("Data_Entrada"))
                        umaCaixa.Data_Saida = DALConn.NullValue(dr("Data_Saida"))
                        umaCaixa.Encomenda = DALConn.NullValue(dr("Encomenda"))
                        umaCaixa.Fornecedor = DALConn.NullValue(dr("Fornecedor"))
                        If dr("Cliente_Final") IsNot DBNull.Value Then
                            umaCaixa.Cliente_Final = dalEnderecos.Load(dr, "")
                        End If
                        umaCaixa.Palete = DALConn.NullValue(dr("Palete"))
                        umaCaixa.PackingList = DALConn.NullValue(dr("PackingList"))
                        umaCaixa.BarCode = DALConn.NullValue(dr("BarCode"))
                        umaCaixa.PedidoCliente = DALConn.NullValue(dr("PedidoCliente"))
                        umaCaixa.Observacoes = DALConn.NullValue(dr("Observacoes"))
                        umaCaixa.Itens = DALConn.NullValue(dr("Itens"))
                        caixas.Add(umaCaixa)
                    Next
                End If

            End Using

            Return caixas

        End Function

        ''' <summary>
        ''' Returns, for each requested packing list, the localizers it contains with their box
        ''' counts, all taken from one call to verClientePackingListsCaixas.
        ''' </summary>
        Public Function Lista(ByVal Cliente As String, ByVal PackingList As List(Of String)) As List(Of PackingListCaixas)

            Dim resultado As New List(Of PackingListCaixas)
            Using dt As New DataTable
                Using conn = New SqlConnection(DALConn.StringCnn)
                    conn.Open()

                    Using da As New SqlDataAdapter("verClientePackingListsCaixas", conn)
                        da.SelectCommand.CommandType = CommandType.StoredProcedure
                        da.SelectCommand.Parameters.AddWithValue("@Cliente", Cliente)
                        ' The names are escaped and joined into one XML document. For example, "A"
                        ' and "B&C" become
                        ' <PACKINGLISTS><PACKINGLIST>A</PACKINGLIST><PACKINGLIST>B&amp;C</PACKINGLIST></PACKINGLISTS>.
                        ' An empty list still produces one empty PACKINGLIST element.
                        da.SelectCommand.Parameters.AddWithValue("@PackingLists", "<PACKINGLISTS><PACKINGLIST>" & String.Join("</PACKINGLIST><PACKINGLIST>", PackingList.Select(Function(p) System.Security.SecurityElement.Escape(p)).ToArray()) & "</PACKINGLIST></PACKINGLISTS>")

                        da.Fill(dt)
                        conn.Close()

                    End Using

                End Using

                If dt IsNot Nothing Then
                    ' One result entry is made per requested name, in input order. A name with no
                    ' matching rows still gets an entry with an empty Localizadores list, and a
                    ' name repeated in the input gives repeated entries.
                    For Each item In PackingList


                        Dim CaixaItem = New PackingListCaixas
                        resultado.Add(CaixaItem)
                        CaixaItem.PackingList = item
                        CaixaItem.Localizadores = New List(Of clsLocalizadorNCaixas)
                        ' Rows are matched to the requested name without regard to case, so a
                        ' request for "PL1" picks up rows stored as "pl1". Localizador and NCaixas
                        ' are assigned late-bound from the row values.
                        CaixaItem.Localizadores.AddRange(dt.Rows.Cast(Of Object)().Where(Function(x) x("PackingList").ToString.ToLower = item.ToLower).[Select](
                            Function(x) New clsLocalizadorNCaixas With {
                                .Localizador = x("Localizador"),
                                .NCaixas = x("Caixas")}))
                    Next

                End If

            End Using

            Return resultado

        End Function

        ''' <summary>
        ''' Loads a single box by its Guid through ver_Caixa. It returns Nothing when the procedure
        ''' gives no rows.
        ''' </summary>
        Public Function Ficha(ByVal Caixa As Guid,
                              Optional ByRef conn As SqlConnection = Nothing) As clsCaixa

            Dim umaCaixa As clsCaixa = Nothing
            Using dt As New DataTable
                Using cn = New SqlConnection(DALConn.StringCnn)
                    cn.Open()

                    Using da As New SqlDataAdapter("ver_Caixa", cn)
                        da.SelectCommand.CommandType = CommandType.StoredProcedure
                        da.SelectCommand.Parameters.AddWithValue("@Caixa", Caixa)
                        da.Fill(dt)
                        cn.Close()
                    End Using
                End Using

                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then

                    ' Only the first row is mapped, through the generic DALConn.ToType. Any
                    ' further rows are ignored.
                    umaCaixa = DALConn.ToType(Of clsCaixa)(dt.Rows(0), "")

                    If umaCaixa IsNot Nothing Then
                        ' The nested position and final-client objects are rebuilt from the row's
                        ' flat columns after the generic mapping, and only for columns that are
                        ' not DBNull.
                        If dt.Rows(0)("Posicao_Logistica") IsNot DBNull.Value Then
                            umaCaixa.Posicao_Logistica = New clsPosicao_Logistica With {.Posicao_Logistica = CType(dt.Rows(0)("Posicao_Logistica"), String), .Descricao = CType(DALConn.NullValue(dt.Rows(0)("Descricao")), String)}
                        End If
                        If dt.Rows(0)("Cliente_Final") IsNot DBNull.Value Then
                            umaCaixa.Cliente_Final = dalEnderecos.Load(dt.Rows(0), "")
                        End If
                    End If

                End If

            End Using

            Return umaCaixa

        End Function

        ''' <summary>
        ''' Assigns a logistic position to the box with the given barcode through
        ''' RegistarCaixaPosicaoLogistica.
        ''' </summary>
        Public Sub RegistarPosicaoLogistica(Barcode As String, PosicaoLogistica As String)
            Using conn = New SqlConnection(DALConn.StringCnn)
                conn.Open()

                Using cmd As New SqlCommand("RegistarCaixaPosicaoLogistica", conn)

                    cmd.CommandType = CommandType.StoredProcedure

                    cmd.Parameters.AddWithValue("@Posicao_Logistica", PosicaoLogistica)
                    cmd.Parameters.AddWithValue("@Barcode", Barcode)

                    Dim lines As Integer = cmd.ExecuteNonQuery()

                    ' A count of zero affected rows is reported as a missing box, and the
                    ' exception ends the call. The Using blocks still dispose the connection even
                    ' though the Close below is skipped.
                    If lines = 0 Then
                        Throw New Exception("A caixa não existe!")
                    End If

                    conn.Close()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Marks the box with this barcode through PicarCaixa. It uses the same zero-rows check as
        ''' RegistarPosicaoLogistica.
        ''' </summary>
        Public Sub PicarCaixa(Barcode As String)
            Using conn = New SqlConnection(DALConn.StringCnn)
                conn.Open()

                Using cmd As New SqlCommand("PicarCaixa", conn)

                    cmd.CommandType = CommandType.StoredProcedure

                    cmd.Parameters.AddWithValue("@Barcode", Barcode)

                    Dim lines As Integer = cmd.ExecuteNonQuery()

                    If lines = 0 Then
                        Throw New Exception("A caixa não existe!")
                    End If

                    conn.Close()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Creates a box from a barcode, a packing list and a position through InserirCaixaBarCode.
        ''' Zero affected rows raises "A caixa não foi criada!".
        ''' </summary>
        Public Sub InserirCaixaBarcode(PackingList As String, PosicaoLogistica As String, Barcode As String)
            Using conn = New SqlConnection(DALConn.StringCnn)
                conn.Open()

                Using cmd As New SqlCommand("InserirCaixaBarCode", conn)


                    cmd.CommandType = CommandType.StoredProcedure

                    cmd.Parameters.AddWithValue("@PackingList", PackingList)
                    cmd.Parameters.AddWithValue("@PosicaoLogistica", PosicaoLogistica)
                    cmd.Parameters.AddWithValue("@Barcode", Barcode)

                    Dim lines As Integer = cmd.ExecuteNonQuery()

                    If lines = 0 Then
                        Throw New Exception("A caixa não foi criada!")
                    End If

                    conn.Close()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Returns localizer box counts for one client order. The list starts empty and is replaced
        ''' only when rows exist, so this method never returns Nothing.
        ''' </summary>
        Public Function PedidoClienteCaixas(Cliente As String, PedidoCliente As String) As List(Of clsLocalizadorNCaixas)
            Dim lista = New List(Of clsLocalizadorNCaixas)

            Using dt As New DataTable
                Using cn = New SqlConnection(DALConn.StringCnn)
                    cn.Open()

                    Using da As New SqlDataAdapter("verPedidoClienteCaixas", cn)
                        da.SelectCommand.CommandType = CommandType.StoredProcedure
                        da.SelectCommand.Parameters.AddWithValue("@Cliente", Cliente)
                        da.SelectCommand.Parameters.AddWithValue("@PedidoCliente", PedidoCliente)
                        da.Fill(dt)
                        cn.Close()
                    End Using
                End Using

                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then

                    lista = dt.Rows.Cast(Of Object)().[Select](
                        Function(x) New clsLocalizadorNCaixas With {
                            .Localizador = x("Localizador"),
                            .NCaixas = x("Caixas"),
                            .PedidoCliente = x("PedidoCliente")}).ToList

                End If
            End Using

            Return lista
        End Function

        ''' <summary>
        ''' Runs FinalizarPackingList for the given packing list and barcode. The affected-row count
        ''' is not checked, so this method raises no error of its own when nothing matches.
        ''' </summary>
        Public Sub FinalizarPackingList(PackingList As String, Barcode As String)
            Using cn = New SqlConnection(DALConn.StringCnn)
                cn.Open()

                Using cmd As New SqlCommand("FinalizarPackingList", cn)

                    cmd.CommandType = CommandType.StoredProcedure

                    cmd.Parameters.AddWithValue("@PackingList", PackingList)
                    cmd.Parameters.AddWithValue("@Barcode", Barcode)

                    cmd.ExecuteNonQuery()

                    cn.Close()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Groups the rows of getPackingListNotSend by packing list, producing one entry per
        ''' distinct name with its entry date and the distinct barcodes.
        ''' </summary>
        Public Function getPackingListNotSend(Cliente As String) As List(Of PackingListBarcodes)

            Dim lista = New List(Of PackingListBarcodes)

            Using dt As New DataTable

                Using cn = New SqlConnection(DALConn.StringCnn)
                    cn.Open()

                    Using da As New SqlDataAdapter("getPackingListNotSend", cn)
                        da.SelectCommand.CommandType = CommandType.StoredProcedure
                        da.SelectCommand.Parameters.AddWithValue("@Cliente", Cliente)
                        da.Fill(dt)
                        cn.Close()

                    End Using
                End Using

                If dt IsNot Nothing Then
                    ' Distinct names come from the PackingList column, cast to String. Each name
                    ' is then processed by the lambda, which adds one entry to lista.
                    Dim listPackingLists = dt.Rows.Cast(Of Object)().[Select](Function(x) CType(x("PackingList"), String)).Distinct.ToList
                    listPackingLists.ForEach(Sub(PackingList)

                                                 Dim Packing = New PackingListBarcodes With {.PackingList = PackingList}
                                                 ' The entry date is the Data value of the first row
                                                 ' for this packing list. Rows are matched with a
                                                 ' late-bound Object comparison.
                                                 Packing.DataEntrada = dt.Rows.Cast(Of Object)().Where(Function(x) x("PackingList") = PackingList).Select(Function(x) x("Data")).FirstOrDefault()

                                                 ' Barcodes are de-duplicated inside each packing
                                                 ' list. For example, rows (PL1, B1), (PL1, B1) and
                                                 ' (PL1, B2) give Barcodes B1 and B2.
                                                 Packing.Barcodes = dt.Rows.Cast(Of Object)().Where(Function(x) x("PackingList") = PackingList).Select(Function(x) CType(x("Barcode"), String)).Distinct.ToList()
                                                 lista.Add(Packing)
                                             End Sub)
                End If

            End Using

            Return lista
        End Function
        ''' <summary>
        ''' Sends the client's packing lists to setPackingListsSendData in one call, using the same
        ''' escaped XML shape as the packing-list overload of Lista.
        ''' </summary>
        Public Sub setPackingListsSendData(Cliente As String, PackingLists As List(Of String))
            Using cn = New SqlConnection(DALConn.StringCnn)
                cn.Open()

                Using cmd As New SqlCommand("setPackingListsSendData", cn)
                    cmd.CommandType = CommandType.StoredProcedure

                    cmd.Parameters.AddWithValue("@Cliente", Cliente)
                    ' An empty PackingLists list still yields one empty PACKINGLIST element rather
                    ' than an empty document.
                    cmd.Parameters.AddWithValue("@PackingList", "<PACKINGLISTS><PACKINGLIST>" & String.Join("</PACKINGLIST><PACKINGLIST>", PackingLists.Select(Function(p) System.Security.SecurityElement.Escape(p)).ToArray()) & "</PACKINGLIST></PACKINGLISTS>")

                    cmd.ExecuteNonQuery()

                    cn.Close()
                End Using
            End Using

        End Sub

        ''' <summary>
        ''' Sends every barcode/client-order pair in one XML parameter to saveBarcodePedidoCliente.
        ''' </summary>
        Public Sub saveBarcodePedidoCliente(Cliente As String, BarCodesPedidosCliente As List(Of BarCodePedidoCliente))
            Using cn = New SqlConnection(DALConn.StringCnn)
                cn.Open()

                Using cmd As New SqlCommand("saveBarcodePedidoCliente", cn)
                    cmd.CommandType = CommandType.StoredProcedure

                    cmd.Parameters.AddWithValue("@Cliente", Cliente)
                    ' Both values of each pair are escaped. For example, Barcode "X1" with
                    ' PedidoCliente "P<1" becomes
                    ' <BarcodePedidoCliente><Barcode>X1</Barcode><PedidoCliente>P&lt;1</PedidoCliente></BarcodePedidoCliente>
                    ' inside the BarcodesPedidoCliente root.
                    cmd.Parameters.AddWithValue("@BarCodesPedidosCliente", "<BarcodesPedidoCliente><BarcodePedidoCliente>" & String.Join("</BarcodePedidoCliente><BarcodePedidoCliente>", BarCodesPedidosCliente.Select(Function(x As BarCodePedidoCliente) $"<Barcode>{System.Security.SecurityElement.Escape(x.Barcode)}</Barcode><PedidoCliente>{System.Security.SecurityElement.Escape(x.PedidoCliente)}</PedidoCliente>").ToArray()) & "</BarcodePedidoCliente></BarcodesPedidoCliente>")

                    cmd.ExecuteNonQuery()

                    cn.Close()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Lists the logistic positions for a client localizer. The rows of getLocalizadorPosicoes
        ''' are mapped through DALConn.getLista.
        ''' </summary>
        Public Function LocalizadorPosicoes(Cliente As String, Localizador As String) As List(Of clsPosicao_Logistica)

            Dim lista As List(Of clsPosicao_Logistica) = Nothing
            Using dt As New DataTable

                Using cn = New SqlConnection(DALConn.StringCnn)
                    cn.Open()

                    Using da As New SqlDataAdapter("getLocalizadorPosicoes", cn)
                        da.SelectCommand.CommandType = CommandType.StoredProcedure
                        da.SelectCommand.Parameters.AddWithValue("@Cliente", Cliente)
                        da.SelectCommand.Parameters.AddWithValue("@Localizador", Localizador)
                        da.Fill(dt)
                        cn.Close()
                    End Using

                End Using

                If dt IsNot Nothing Then
                    lista = DALConn.getLista(Of clsPosicao_Logistica)(dt, "")
                End If

            End Using

            Return lista

        End Function

        ''' <summary>
        ''' Lists the positions for the localizer of the box with this barcode, mapped the same way
        ''' as LocalizadorPosicoes.
        ''' </summary>
        Public Function CaixaLocalizadorPosicoes(Barcode As String) As List(Of clsPosicao_Logistica)

            Dim lista As List(Of clsPosicao_Logistica) = Nothing
            Using dt As New DataTable

                Using cn = New SqlConnection(DALConn.StringCnn)
                    cn.Open()

                    Using da As New SqlDataAdapter("getCaixaLocalizadorPosicoes", cn)
                        da.SelectCommand.CommandType = CommandType.StoredProcedure
                        da.SelectCommand.Parameters.AddWithValue("@Barcode", Barcode)
                        da.Fill(dt)
                        cn.Close()
                    End Using

                End Using

                If dt IsNot Nothing Then
                    lista = DALConn.getLista(Of clsPosicao_Logistica)(dt, "")
                End If

            End Using

            Return lista

        End Function

        ''' <summary>
        ''' Registers an inbound batch of boxes. The packing-list code assigned by the procedure is
        ''' written back onto Entrada, and any rows the procedure returns come back as a list of
        ''' EntradaCaixaErro.
        ''' </summary>
        Public Function InserirEntradaCaixas(Entrada As Classes.Logistica.EntradaCaixas) As List(Of Classes.EntradaCaixaErro)

            Using dt As New DataTable

                Using cn = New SqlConnection(DALConn.StringCnn)
                    cn.Open()

                    Using da = New SqlDataAdapter("InserirEntradaCaixas", cn)
                        da.SelectCommand.CommandType = CommandType.StoredProcedure
                        ' This output parameter holds at most 20 characters. It is sent as DBNull
                        ' so the procedure supplies the value.
                        Dim PackingList = New SqlClient.SqlParameter("@PackingList", SqlDbType.NVarChar, 20)
                        PackingList.Value = DBNull.Value
                        PackingList.Direction = ParameterDirection.Output

                        da.SelectCommand.Parameters.AddWithValue("@Cliente", Entrada.Cliente)
                        da.SelectCommand.Parameters.Add(PackingList)
                        ' The whole Entrada object is serialized by TextFormatHelper and passed as
                        ' the single @Caixas value.
                        da.SelectCommand.Parameters.AddWithValue("@Caixas", Transportes.Global.Common.TextFormat.TextFormatHelper.SerializeObject(Of EntradaCaixas)(Entrada))

                        da.Fill(dt)

                        ' The output value is read only after Fill, because SqlClient sets output
                        ' parameters once the result set has been consumed. Entrada is changed in
                        ' place, so the caller sees the new packing list.
                        Entrada.PackingList = CType(PackingList.Value, String)

                        cn.Close()
                    End Using

                End Using

                ' Each returned row is mapped to an EntradaCaixaErro through DALConn.getLista.
                Return DALConn.getLista(Of Classes.EntradaCaixaErro)(dt, "")

            End Using

        End Function

        ''' <summary>
        ''' Asks CriarPackingListCaixas to create a packing list for the client and returns the code
        ''' it reports through the output parameter.
        ''' </summary>
        Public Function CriarPackingListCaixas(Cliente As String) As String

            Dim PackingList As String = Nothing

            Using cn = New SqlConnection(DALConn.StringCnn)
                cn.Open()

                Using cmd As New SqlCommand("CriarPackingListCaixas", cn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@Cliente", Cliente)
                    Dim PackingListSql = New SqlClient.SqlParameter("@PackingList", SqlDbType.NVarChar, 20)
                    PackingListSql.Value = DBNull.Value
                    PackingListSql.Direction = ParameterDirection.Output
                    cmd.Parameters.Add(PackingListSql)

                    cmd.ExecuteNonQuery()

                    ' The output parameter is read after ExecuteNonQuery has finished, and its
                    ' value is cast to String.
                    PackingList = CType(PackingListSql.Value, String)

                    cn.Close()

                End Using
            End Using

            Return PackingList
        End Function

        Public Function getEntradaStockReportDados(PickingList As String) As DataTable

            Dim lista As New DataTable
            Using cn As New SqlConnection(DALConn.StringCnn)
                cn.Open()

                Using da As New SqlDataAdapter("getEntradaStocksReport", cn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@PackingList", PickingList)

                    da.Fill(lista)

                    cn.Close()

                End Using

            End Using

            Return lista
        End Function

        ''' <summary>
        ''' Returns the raw rows of getPackingListaEntradaCaixas for one packing list as a DataTable
        ''' that the caller owns and must dispose.
        ''' </summary>
        Public Function getPackingListaEntradaCaixas(PackingList As String) As DataTable

            Dim lista As New DataTable
            Using cn As New SqlConnection(DALConn.StringCnn)
                cn.Open()

                Using da As New SqlDataAdapter("getPackingListaEntradaCaixas", cn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@PackingList", PackingList)

                    da.Fill(lista)

                    cn.Close()

                End Using

            End Using

            Return lista
        End Function

    End Class
End Namespace
