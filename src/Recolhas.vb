' Data access for pickup records (Recolha) and related shipment data, where each public method
' opens its own SqlConnection from StringCnn, calls one or more stored procedures and maps the
' results into domain objects through the inherited getFicha and getLista helpers. Writes either
' serialize a whole object or list to text with TextFormatHelper.SerializeObject and send it as a
' single parameter, or pass individual fields. Reads that need addresses filter the main result
' table by ID and read each matching row twice with the MoradaEntrega_ and MoradaRecolha_
' prefixes. Callers get the shared instance through GetInstance. No connection or transaction is
' shared between calls.
Imports Classes
Imports Classes.Logistica
Imports System.Data.SqlClient
Imports Transportes.Global.Common.TextFormat
Imports System.Data.DataTableExtensions

''' <summary>
''' Stateless apart from the shared instance: no method reads or writes instance fields, so calls
''' can come in any order and each one stands alone against the database.
''' </summary>
Public Class Recolhas
    Inherits dalBase

    ''' <summary>
    ''' Holds the instance handed out by GetInstance; it stays Nothing until the first call.
    ''' </summary>
    Private Shared MinhaInstancia As Recolhas

    ''' <summary>
    ''' Creates the instance on the first call and returns that same object on every later call.
    ''' </summary>
    Public Shared Function GetInstance() As Recolhas
        If MinhaInstancia Is Nothing Then MinhaInstancia = New Recolhas
        Return MinhaInstancia
    End Function

    ''' <summary>
    ''' Sends the whole Recolha as one serialized text parameter to GravarRecolhaRE and stores the
    ''' scalar the procedure returns in the Recolha property, so callers see the value the database
    ''' assigned. The command runs inside a transaction that is committed only after ExecuteScalar
    ''' succeeds.
    ''' </summary>
    Private Sub GravarRE(ByVal umaRecolha As Recolha)
        Using conn As New SqlConnection(StringCnn)
            conn.Open()
            ' If anything throws before Commit, disposing the SqlTransaction rolls the write back,
            ' so a failed save leaves nothing behind.
            Using trans As SqlTransaction = conn.BeginTransaction
                Using cmd As New SqlCommand("GravarRecolhaRE", conn, trans)
                    cmd.CommandType = CommandType.StoredProcedure
                    ' Serialization happens here, after the caller has set Novo and ID, so those
                    ' values travel inside the payload rather than as separate parameters.
                    cmd.Parameters.AddWithValue("@umaRecolha", TextFormatHelper.SerializeObject(umaRecolha))
                    ' Whatever scalar the procedure selects is assigned back to the object,
                    ' overwriting any value the caller put in Recolha.
                    umaRecolha.Recolha = cmd.ExecuteScalar
                End Using
                ' Commit must follow the command's disposal but stay inside the transaction's
                ' Using block, because leaving that block uncommitted rolls everything back.
                trans.Commit()
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Prepares a new record for the RE procedure by marking it new and giving it a fresh GUID,
    ''' then saves it through GravarRE.
    ''' </summary>
    Sub InserirRE(ByVal umaRecolha As Recolha)
        umaRecolha.Novo = True
        ' A new GUID is generated on every call, so inserting the same object twice produces two
        ' records with different IDs.
        umaRecolha.ID = Guid.NewGuid
        GravarRE(umaRecolha)
    End Sub

    Private Sub Gravar(ByVal umaRecolha As Recolha)
        Using conn As New SqlConnection(StringCnn)
            conn.Open()
            Using trans As SqlTransaction = conn.BeginTransaction
                Using cmd As New SqlCommand("GravarRecolha", conn, trans)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@umaRecolha", TextFormatHelper.SerializeObject(umaRecolha))
                    umaRecolha.Recolha = cmd.ExecuteScalar
                End Using
                trans.Commit()
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Marks the object as new and gives it a new GUID before the save, so the serialized payload
    ''' carries Novo = True and the freshly generated ID.
    ''' </summary>
    Sub Inserir(ByVal umaRecolha As Recolha)
        umaRecolha.Novo = True
        umaRecolha.ID = Guid.NewGuid
        Gravar(umaRecolha)
    End Sub
    ''' <summary>
    ''' Keeps the object's existing ID and sends it with Novo = False, so the same GravarRecolha
    ''' procedure receives the flag that distinguishes an update from an insert.
    ''' </summary>
    Sub Alterar(ByVal umaRecolha As Recolha)
        umaRecolha.Novo = False
        Gravar(umaRecolha)
    End Sub
    ''' <summary>
    ''' Deletes a pickup by ID through EliminarRecolha on a connection opened here, running a single
    ''' statement without an explicit transaction.
    ''' </summary>
    Sub Eliminar(ByVal ID As Guid, Optional ByRef conn As SqlConnection = Nothing, Optional ByRef trans As SqlTransaction = Nothing)
        Using cn As New SqlConnection(StringCnn)
            cn.Open()
            Using cmd As SqlCommand = New SqlCommand("EliminarRecolha", cn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@ID", ID)
                cmd.ExecuteNonQuery()
                cn.Close()
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Updates a dispatch request and its locator lines as one unit: the address is saved through
    ''' dalMoradas, the request row is updated, and one line row is inserted per LocalizadorNCaixas
    ''' entry, all on the same connection and transaction. Nothing is kept unless every step
    ''' succeeds and Commit is reached.
    ''' </summary>
    Sub Alterar(ByVal umPedido_Expedicao As clsPedido_Expedicao)
        Using conn As New SqlConnection(StringCnn)
            conn.Open()
            ' The transaction starts before the address update so a failure in the request update
            ' or any line insert also undoes the address change.
            Using trans As SqlTransaction = conn.BeginTransaction
                ' The connection and transaction are passed ByRef-compatible to
                ' dalMoradas.Alterar, so its work joins this transaction instead of committing on
                ' its own.
                Dim dalMoradas As dalMoradas = dalMoradas.GetInstance()
                dalMoradas.Alterar(umPedido_Expedicao.Morada, conn, trans)

                Using cmd As New SqlCommand("Alterar_Pedido_Expedicao", conn, trans)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@Pedido_Expedicao", umPedido_Expedicao.Pedido_Expedicao)
                    cmd.Parameters.AddWithValue("@Cliente", NullValueDB(umPedido_Expedicao.Cliente.Username))
                    cmd.Parameters.AddWithValue("@Cliente_Final", DALConn.NullValueDB(umPedido_Expedicao.Cliente_Final))
                    cmd.Parameters.AddWithValue("@Morada", NullValueDB(umPedido_Expedicao.Morada.Morada))
                    cmd.Parameters.AddWithValue("@Referencia", DALConn.NullValueDB(umPedido_Expedicao.Referencia))
                    cmd.ExecuteNonQuery()
                End Using
                ' One insert per entry; an empty LocalizadorNCaixas collection simply skips this
                ' loop and only the address and request updates are committed.
                For Each umLocalizadorNCaixa In umPedido_Expedicao.LocalizadorNCaixas
                    Using cmLocalizadorNCaixas As SqlCommand = New SqlCommand("Inserir_Pedido_Expedicao_Localizador_NCaixa", conn, trans)
                        cmLocalizadorNCaixas.CommandType = CommandType.StoredProcedure
                        cmLocalizadorNCaixas.Parameters.AddWithValue("@Pedido_Expedicao", umPedido_Expedicao.Pedido_Expedicao)
                        cmLocalizadorNCaixas.Parameters.AddWithValue("@Cliente", NullValueDB(umPedido_Expedicao.Cliente.Username))
                        cmLocalizadorNCaixas.Parameters.AddWithValue("@Localizador", NullValueDB(umLocalizadorNCaixa.Localizador))
                        cmLocalizadorNCaixas.Parameters.AddWithValue("@NCaixas", DALConn.NullValueDB(umLocalizadorNCaixa.NCaixas))
                        ' In Visual Basic a string compared with = Nothing is also true for an
                        ' empty string, so both Nothing and "" send "" here; for example a
                        ' PedidoCliente of "ABC" is sent unchanged, while Nothing becomes ""
                        ' rather than DBNull.
                        cmLocalizadorNCaixas.Parameters.AddWithValue("@PedidoCliente", If(umLocalizadorNCaixa.PedidoCliente = Nothing, "", umLocalizadorNCaixa.PedidoCliente))
                        cmLocalizadorNCaixas.ExecuteNonQuery()
                    End Using
                Next
                ' Commit comes only after the last line insert, so a failure on, say, the third of
                ' five lines rolls back the first two along with the request and address updates.
                trans.Commit()
                conn.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Loads one pickup by ID. verRecolha is expected to return three result sets: the pickup row
    ''' with both address column groups, its volumes, and its state history.
    ''' </summary>
    Function Ficha(ByVal ID As Guid) As Recolha
        Dim umaRecolha As Recolha = Nothing
        Using ds As New DataSet
            Using conn As New SqlConnection(StringCnn)
                conn.Open()
                Using da As New SqlDataAdapter("verRecolha", conn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@ID", ID)
                    da.Fill(ds)
                    conn.Close()
                End Using
            End Using
            ' When the first table maps to no object, the method returns Nothing and the child
            ' tables are never read.
            umaRecolha = getFicha(Of Recolha)(ds.Tables(0))
            ' Addresses, volumes and states are only attached to an existing object, which is why
            ' the child mapping sits inside this check.
            If umaRecolha IsNot Nothing Then
                ' The same header table is read twice with different column prefixes, once for the
                ' delivery address and once for the pickup address.
                umaRecolha.MoradaEntrega = getFicha(Of clsMorada)(ds.Tables(0), "MoradaEntrega_")
                umaRecolha.MoradaRecolha = getFicha(Of clsMorada)(ds.Tables(0), "MoradaRecolha_")
                ' Tables(1) and Tables(2) are accessed by position, so the procedure must keep
                ' returning volumes second and states third.
                umaRecolha.Volumes = getLista(Of RecolhaVolume)(ds.Tables(1))
                umaRecolha.Estados = getLista(Of ObjectoEstado)(ds.Tables(2))
            End If
        End Using
        Return umaRecolha
    End Function
    ''' <summary>
    ''' Same mapping as the ID overload, but looks the pickup up by its number through
    ''' verRecolhaNumero; the three result sets must come back in the same order.
    ''' </summary>
    Function Ficha(ByVal Numero As String) As Recolha
        Dim umaRecolha As Recolha = Nothing
        Using ds As New DataSet
            Using conn As New SqlConnection(StringCnn)
                conn.Open()
                Using da As New SqlDataAdapter("verRecolhaNumero", conn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Numero", Numero)
                    da.Fill(ds)
                    conn.Close()
                End Using
            End Using
            umaRecolha = getFicha(Of Recolha)(ds.Tables(0))
            If umaRecolha IsNot Nothing Then
                umaRecolha.MoradaEntrega = getFicha(Of clsMorada)(ds.Tables(0), "MoradaEntrega_")
                umaRecolha.MoradaRecolha = getFicha(Of clsMorada)(ds.Tables(0), "MoradaRecolha_")
                umaRecolha.Volumes = getLista(Of RecolhaVolume)(ds.Tables(1))
                umaRecolha.Estados = getLista(Of ObjectoEstado)(ds.Tables(2))
            End If
        End Using
        Return umaRecolha
    End Function

#Region "Desktop"
    ''' <summary>
    ''' Lists pickups for a branch and type, optionally narrowed by company. Each object is mapped
    ''' from the table, then its two addresses are rebuilt from the rows whose ID matches it.
    ''' </summary>
    Function Lista(ByVal Filial As String, ByVal Tipo As RecolhaTipos, Optional Empresa As String = "", Optional ByRef conn As SqlConnection = Nothing, Optional ByRef trans As SqlTransaction = Nothing) As List(Of Recolha)
        Dim listaRecolhas As New List(Of Recolha)
        Using dt As New DataTable
            Using cn As New SqlConnection(StringCnn)
                cn.Open()
                Using da = New SqlDataAdapter("verRecolhasEstadoEmpresa", cn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Tipo", Tipo)
                    ' An empty or Nothing Empresa is sent as DBNull, so for example Empresa = ""
                    ' passes NULL to verRecolhasEstadoEmpresa rather than an empty string.
                    da.SelectCommand.Parameters.AddWithValue("@Empresa", If(String.IsNullOrEmpty(Empresa), DBNull.Value, Empresa))
                    da.SelectCommand.Parameters.AddWithValue("@Filial", Filial)
                    da.Fill(dt)
                    cn.Close()
                End Using
            End Using
            ' Mapping the whole table first yields one Recolha per row; the loop below then goes
            ' back to the raw rows to fill in the address objects.
            listaRecolhas = getLista(Of Recolha)(dt)
            For Each recolha In listaRecolhas
                ' The LINQ query is deferred, so it is evaluated again by Count and by
                ' CopyToDataTable; it compares the row's ID column with the object's ID.
                Dim drs = From dr In dt Where dr("ID") = recolha.ID
                ' CopyToDataTable throws when its source has no rows, so the count check keeps a
                ' pickup without a matching row from failing the whole list.
                If drs.Count > 0 Then
                    Using dts = drs.CopyToDataTable
                        recolha.MoradaEntrega = getFicha(Of clsMorada)(dts, "MoradaEntrega_")
                        recolha.MoradaRecolha = getFicha(Of clsMorada)(dts, "MoradaRecolha_")
                    End Using
                End If
            Next
        End Using
        Return listaRecolhas
    End Function

    ''' <summary>
    ''' Same flow as the branch and type overload, but verRecolhasEstadoEmpresaData also receives a
    ''' start and end date, and Empresa is required as a parameter while still becoming DBNull when
    ''' empty.
    ''' </summary>
    Function Lista(ByVal Filial As String, ByVal Tipo As RecolhaTipos, ByVal Empresa As String, ByVal DataInicio As Date, ByVal DataFim As Date) As List(Of Recolha)
        Dim listaRecolhas As New List(Of Recolha)
        Using dt As New DataTable
            Using cn As New SqlConnection(StringCnn)
                cn.Open()
                Using da = New SqlDataAdapter("verRecolhasEstadoEmpresaData", cn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Tipo", Tipo)
                    da.SelectCommand.Parameters.AddWithValue("@Empresa", If(String.IsNullOrEmpty(Empresa), DBNull.Value, Empresa))
                    da.SelectCommand.Parameters.AddWithValue("@DataInicio", DataInicio)
                    da.SelectCommand.Parameters.AddWithValue("@DataFim", DataFim)
                    da.SelectCommand.Parameters.AddWithValue("@Filial", Filial)
                    da.Fill(dt)
                    cn.Close()
                End Using
            End Using
            listaRecolhas = getLista(Of Recolha)(dt)
            For Each recolha In listaRecolhas
                Dim drs = From dr In dt Where dr("ID") = recolha.ID
                If drs.Count > 0 Then
                    Using dts = drs.CopyToDataTable
                        recolha.MoradaEntrega = getFicha(Of clsMorada)(dts, "MoradaEntrega_")
                        recolha.MoradaRecolha = getFicha(Of clsMorada)(dts, "MoradaRecolha_")
                    End Using
                End If
            Next
        End Using
        Return listaRecolhas
    End Function

    ''' <summary>
    ''' Lists a branch's pickups of one type for a day. verRecolhasDia returns pickups first and all
    ''' their volumes second, and each volume is assigned to its pickup in memory.
    ''' </summary>
    Function Lista(ByVal Filial As String, ByVal Tipo As RecolhaTipos, ByVal Dia As Date) As List(Of Recolha)
        Dim listaRecolhas As New List(Of Recolha)
        Using ds As New DataSet
            Using conn As New SqlConnection(StringCnn)
                conn.Open()
                Using da = New SqlDataAdapter("verRecolhasDia", conn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Tipo", Tipo)
                    da.SelectCommand.Parameters.AddWithValue("@Dia", Dia)
                    da.SelectCommand.Parameters.AddWithValue("@Filial", Filial)
                    da.Fill(ds)
                    conn.Close()
                End Using
            End Using
            listaRecolhas = getLista(Of Recolha)(ds.Tables(0))
            ' Volumes for every pickup arrive in one table and are mapped once, before the loop,
            ' rather than queried per pickup.
            Dim Volumes = getLista(Of RecolhaVolume)(ds.Tables(1))
            For Each recolha In listaRecolhas
                Dim drs = From dr In ds.Tables(0) Where dr("ID") = recolha.ID
                If drs.Count > 0 Then
                    Using dts = drs.CopyToDataTable
                        recolha.MoradaEntrega = getFicha(Of clsMorada)(dts, "MoradaEntrega_")
                        recolha.MoradaRecolha = getFicha(Of clsMorada)(dts, "MoradaRecolha_")
                    End Using
                End If
                ' Each pickup gets a new list holding only the volumes whose Recolha field equals
                ' its ID; a pickup with no volumes gets an empty list, not Nothing.
                recolha.Volumes = (From x In Volumes Where x.Recolha = recolha.ID Select x).ToList
            Next
        End Using
        Return listaRecolhas
    End Function

    ''' <summary>
    ''' Lists a client's pickups between two dates through verRecolhasCliente, rebuilding the two
    ''' addresses per pickup the same way as the other list overloads; volumes are not loaded.
    ''' </summary>
    Function Lista(ByVal Cliente As String, ByVal DataInicial As Date, ByVal DataFinal As Date) As List(Of Recolha)
        Dim listaRecolhas As New List(Of Recolha)
        Using dt As New DataTable
            Using cn As New SqlConnection(StringCnn)
                cn.Open()
                Using da = New SqlDataAdapter("verRecolhasCliente", cn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Cliente", Cliente)
                    da.SelectCommand.Parameters.AddWithValue("@DataInicial", DataInicial)
                    da.SelectCommand.Parameters.AddWithValue("@DataFinal", DataFinal)
                    da.Fill(dt)
                    cn.Close()
                End Using
            End Using
            listaRecolhas = getLista(Of Recolha)(dt)
            For Each recolha In listaRecolhas
                Dim drs = From dr In dt Where dr("ID") = recolha.ID
                If drs.Count > 0 Then
                    Using dts = drs.CopyToDataTable
                        recolha.MoradaEntrega = getFicha(Of clsMorada)(dts, "MoradaEntrega_")
                        recolha.MoradaRecolha = getFicha(Of clsMorada)(dts, "MoradaRecolha_")
                    End Using
                End If
            Next
        End Using
        Return listaRecolhas
    End Function

#End Region

    ''' <summary>
    ''' Records registration details for an existing pickup, sending only its ID and five fields
    ''' rather than the serialized object, with each value passed through NullValueDB.
    ''' </summary>
    Sub RegistarRecolha(ByVal umaRecolha As Recolha)
        Using cn As New SqlConnection(StringCnn)
            cn.Open()
            Using cmd As New SqlCommand("RegistarRecolha", cn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Id", NullValueDB(umaRecolha.ID))
                cmd.Parameters.AddWithValue("@ServicoMarcado", NullValueDB(umaRecolha.ServicoMarcado))
                cmd.Parameters.AddWithValue("@CartaPorteExt", NullValueDB(umaRecolha.CartaPorteExt))
                cmd.Parameters.AddWithValue("@RecolhaExt", NullValueDB(umaRecolha.RecolhaExt))
                cmd.Parameters.AddWithValue("@Operador", NullValueDB(umaRecolha.Operador))
                cmd.Parameters.AddWithValue("@NCaixasMarcadas", NullValueDB(umaRecolha.NCaixasMarcadas))
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Records a state change for a pickup, sending its ID, the new state, the operator and the
    ''' reason to AlterarRecolhaEstado, each through NullValueDB.
    ''' </summary>
    Sub AlterarEstado(ByVal Recolha As Guid, ByVal Operador As String, ByVal Motivo As String, ByVal Estado As RecolhaEstados)
        Using cn As New SqlConnection(StringCnn)
            cn.Open()
            Using cmd As New SqlCommand("AlterarRecolhaEstado", cn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Id", NullValueDB(Recolha))
                cmd.Parameters.AddWithValue("@Operador", NullValueDB(Operador))
                cmd.Parameters.AddWithValue("@Estado", NullValueDB(Estado))
                cmd.Parameters.AddWithValue("@Motivo", NullValueDB(Motivo))
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Returns the count of pending pickups as reported by NumeroRecolhasPendentes, defaulting to
    ''' 0.
    ''' </summary>
    Function NumeroRecolhasPendentes() As Integer
        Dim Numero As Integer = 0
        Using cn As New SqlConnection(StringCnn)
            cn.Open()
            Using cmd As New SqlCommand("NumeroRecolhasPendentes", cn)
                cmd.CommandType = CommandType.StoredProcedure
                ' The scalar is converted to text and parsed; when parsing fails Integer.TryParse
                ' sets Numero to 0, so a result of "7" gives 7 while a Nothing result becomes ""
                ' and gives 0.
                Integer.TryParse(CStr(cmd.ExecuteScalar), Numero)
                cn.Close()
            End Using
        End Using
        Return Numero
    End Function

    ''' <summary>
    ''' Builds consignment notes with their packages from two result sets: notes in Tables(0) and
    ''' packages for all of them in Tables(1). Any other number of result sets yields an empty list.
    ''' </summary>
    Function getRecolhasTransportaPorExportar() As List(Of clsCartas_Porte)
        Dim CartasPorte As New List(Of clsCartas_Porte)
        Using Ds As New DataSet
            Using cn As New SqlConnection(StringCnn)
                cn.Open()
                Using da As New SqlDataAdapter("getRecolhasTransportaPorExportar", cn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.Fill(Ds)
                    cn.Close()
                End Using
            End Using
            If Ds IsNot Nothing Then
                ' Exactly two tables are required; with one or three the loop is skipped and the
                ' caller gets an empty list without an error.
                If Ds.Tables.Count = 2 Then
                    For Each Dr As DataRow In Ds.Tables(0).Rows

                        Dim CartaPorte As New clsCartas_Porte
                        ' Text and reference columns fall back to Nothing on DBNull; the ID is
                        ' turned into a string first.
                        CartaPorte.ID = IIf(Dr("ID") Is DBNull.Value, Nothing, Dr("ID").ToString)
                        CartaPorte.Carta_Porte = IIf(Dr("Carta_Porte") Is DBNull.Value, Nothing, Dr("Carta_Porte"))
                        CartaPorte.Serie = IIf(Dr("Serie") Is DBNull.Value, Nothing, Dr("Serie"))
                        CartaPorte.Utilizador = IIf(Dr("Utilizador") Is DBNull.Value, Nothing, Dr("Utilizador"))
                        CartaPorte.Cliente = IIf(Dr("Cliente") Is DBNull.Value, Nothing, Dr("Cliente"))
                        CartaPorte.Servico = IIf(Dr("Servico") Is DBNull.Value, Nothing, Dr("Servico"))
                        CartaPorte.De = IIf(Dr("De") Is DBNull.Value, Nothing, Dr("De"))
                        CartaPorte.NomeRemetente = IIf(Dr("NomeRemetente") Is DBNull.Value, Nothing, Dr("NomeRemetente"))
                        CartaPorte.TelefoneRemetente = IIf(Dr("TelefoneRemetente") Is DBNull.Value, Nothing, Dr("TelefoneRemetente"))
                        CartaPorte.Morada1Remetente = IIf(Dr("Morada1Remetente") Is DBNull.Value, Nothing, Dr("Morada1Remetente"))
                        CartaPorte.Morada2Remetente = IIf(Dr("Morada2Remetente") Is DBNull.Value, Nothing, Dr("Morada2Remetente"))
                        CartaPorte.CodigoPostalRemetente = IIf(Dr("CodigoPostalRemetente") Is DBNull.Value, Nothing, Dr("CodigoPostalRemetente"))
                        CartaPorte.CidadeRemetente = IIf(Dr("CidadeRemetente") Is DBNull.Value, Nothing, Dr("CidadeRemetente"))
                        CartaPorte.PaisRemetente = IIf(Dr("PaisRemetente") Is DBNull.Value, Nothing, Dr("PaisRemetente"))
                        CartaPorte.Para = IIf(Dr("Para") Is DBNull.Value, Nothing, Dr("Para"))
                        CartaPorte.NomeDestinatario = IIf(Dr("NomeDestinatario") Is DBNull.Value, Nothing, Dr("NomeDestinatario"))
                        CartaPorte.TelefoneDestinatario = IIf(Dr("TelefoneDestinatario") Is DBNull.Value, Nothing, Dr("TelefoneDestinatario"))
                        CartaPorte.Morada1Destinatario = IIf(Dr("Morada1Destinatario") Is DBNull.Value, Nothing, Dr("Morada1Destinatario"))
                        CartaPorte.Morada2Destinatario = IIf(Dr("Morada2Destinatario") Is DBNull.Value, Nothing, Dr("Morada2Destinatario"))
                        CartaPorte.CodigoPostalDestinatario = IIf(Dr("CodigoPostalDestinatario") Is DBNull.Value, Nothing, Dr("CodigoPostalDestinatario"))
                        CartaPorte.CidadeDestinatario = IIf(Dr("CidadeDestinatario") Is DBNull.Value, Nothing, Dr("CidadeDestinatario"))
                        CartaPorte.PaisDestinatario = IIf(Dr("PaisDestinatario") Is DBNull.Value, Nothing, Dr("PaisDestinatario"))
                        CartaPorte.Tipo_Destinatario = IIf(Dr("Tipo_Destinatario") Is DBNull.Value, Nothing, Dr("Tipo_Destinatario"))
                        CartaPorte.Contra_Reembolso = IIf(Dr("Contra_Reembolso") Is DBNull.Value, Nothing, Dr("Contra_Reembolso"))
                        CartaPorte.Valor = IIf(Dr("Valor") Is DBNull.Value, Nothing, Dr("Valor"))
                        ' Percentages, amounts and counts use 0 as their DBNull fallback instead
                        ' of Nothing, so callers see 0 rather than a missing value for these
                        ' fields.
                        CartaPorte.Contra_Reembolso_Percentagem = IIf(Dr("Contra_Reembolso_Percentagem") Is DBNull.Value, 0, Dr("Contra_Reembolso_Percentagem"))
                        CartaPorte.paga_observacoes = IIf(Dr("paga_observacoes") Is DBNull.Value, Nothing, Dr("paga_observacoes"))
                        CartaPorte.Empresa_Externa = IIf(Dr("Empresa_Externa") Is DBNull.Value, Nothing, Dr("Empresa_Externa"))
                        CartaPorte.Num_Carta_Porte_Ext = IIf(Dr("Num_Carta_Porte_Ext") Is DBNull.Value, Nothing, Dr("Num_Carta_Porte_Ext"))
                        CartaPorte.Servico_Ext = IIf(Dr("Servico_Ext") Is DBNull.Value, Nothing, Dr("Servico_Ext"))
                        CartaPorte.Total_Pacotes = IIf(Dr("Total_Pacotes") Is DBNull.Value, Nothing, Dr("Total_Pacotes"))
                        CartaPorte.Total_Kgs = IIf(Dr("Total_Kgs") Is DBNull.Value, Nothing, Dr("Total_Kgs"))
                        CartaPorte.Relacao = IIf(Dr("Relacao") Is DBNull.Value, Nothing, Dr("Relacao"))
                        CartaPorte.Taxa_Combustivel = IIf(Dr("Taxa_Combustivel") Is DBNull.Value, Nothing, Dr("Taxa_Combustivel"))
                        CartaPorte.Taxa_Combustivel_Desconto = IIf(Dr("Taxa_Combustivel_Desconto") Is DBNull.Value, 0, Dr("Taxa_Combustivel_Desconto"))
                        CartaPorte.Total = IIf(Dr("Total") Is DBNull.Value, Nothing, Dr("Total"))
                        CartaPorte.Data = IIf(Dr("Data") Is DBNull.Value, Nothing, Dr("Data"))
                        CartaPorte.Estado = IIf(Dr("Estado") Is DBNull.Value, Nothing, Dr("Estado"))
                        CartaPorte.Tipo = IIf(Dr("Tipo") Is DBNull.Value, Nothing, Dr("Tipo"))
                        CartaPorte.validacao = IIf(Dr("Validacao") Is DBNull.Value, Nothing, Dr("Validacao"))
                        CartaPorte.Pri_NumDoc = IIf(Dr("Pri_NumDoc") Is DBNull.Value, Nothing, Dr("Pri_NumDoc"))
                        CartaPorte.Pri_TipoDoc = IIf(Dr("Pri_TipoDoc") Is DBNull.Value, Nothing, Dr("Pri_TipoDoc"))
                        CartaPorte.Pri_Serie = IIf(Dr("Pri_Serie") Is DBNull.Value, Nothing, Dr("Pri_Serie"))
                        CartaPorte.Pri_Filial = IIf(Dr("Pri_Filial") Is DBNull.Value, Nothing, Dr("Pri_Filial"))
                        CartaPorte.Tipo_Pacote = IIf(Dr("Tipo_Pacote") Is DBNull.Value, Nothing, Dr("Tipo_Pacote"))
                        CartaPorte.Pedido_Documento = IIf(Dr("Pedido_Documento") Is DBNull.Value, Nothing, Dr("Pedido_Documento"))
                        CartaPorte.Pedido_Documento_Observacoes = IIf(Dr("Pedido_Documento_Observacoes") Is DBNull.Value, Nothing, Dr("Pedido_Documento_Observacoes"))
                        ' Flag columns fall back to False on DBNull, so a missing Forma_Irregular,
                        ' Seguro or Recolha_Entrega reads as not set.
                        CartaPorte.Forma_Irregular = IIf(Dr("Forma_Irregular") Is DBNull.Value, False, Dr("Forma_Irregular"))
                        CartaPorte.Valor_Forma_Irregular = IIf(Dr("Valor_Forma_Irregular") Is DBNull.Value, 0, Dr("Valor_Forma_Irregular"))
                        CartaPorte.Seguro = IIf(Dr("Seguro") Is DBNull.Value, False, Dr("Seguro"))
                        CartaPorte.Valor_Mercadoria = IIf(Dr("Valor_Mercadoria") Is DBNull.Value, 0, Dr("Valor_Mercadoria"))
                        CartaPorte.Seguro_Valor = IIf(Dr("Seguro_Valor") Is DBNull.Value, 0, Dr("Seguro_Valor"))
                        CartaPorte.Seguro_Desconto = IIf(Dr("Seguro_Desconto") Is DBNull.Value, 0, Dr("Seguro_Desconto"))
                        CartaPorte.USA_EstadoRemetente = IIf(Dr("USA_EstadoRemetente") Is DBNull.Value, Nothing, Dr("USA_EstadoRemetente"))
                        CartaPorte.USA_EstadoDestinatario = IIf(Dr("USA_EstadoDestinatario") Is DBNull.Value, Nothing, Dr("USA_EstadoDestinatario"))
                        CartaPorte.Recolha_Entrega = IIf(Dr("Recolha_Entrega") Is DBNull.Value, False, Dr("Recolha_Entrega"))
                        CartaPorte.Recolha_Pacotes = IIf(Dr("Recolha_Pacotes") Is DBNull.Value, 0, Dr("Recolha_Pacotes"))
                        CartaPorte.EntregaRecolhaMorada = IIf(Dr("EntregaRecolhaMorada") Is DBNull.Value, 0, Dr("EntregaRecolhaMorada"))
                        ' Packages are matched to their note by equal Carta_Porte and by Serie
                        ' compared in lower case, so a package with Serie "ab" attaches to a note
                        ' with Serie "AB"; the whole package table is scanned once per note.
                        For Each drLinha As DataRow In (From o In Ds.Tables(1).Rows Where o("Carta_Porte") = CartaPorte.Carta_Porte AndAlso o("Serie").ToString.ToLower = CartaPorte.Serie.ToLower).ToList
                            Dim Linha As New clsCP_Pacotes
                            ' The If operator evaluates only the branch it chooses, unlike IIf
                            ' above, so the column value is read only when it is not DBNull.
                            Linha.Id_Pacote = If(drLinha("Id_Pacote") Is DBNull.Value, Nothing, drLinha("Id_Pacote"))
                            Linha.Tipo_Pacote = If(drLinha("Tipo_Pacote") Is DBNull.Value, Nothing, drLinha("Tipo_Pacote"))
                            Linha.Descricao = If(drLinha("Descricao") Is DBNull.Value, Nothing, drLinha("Descricao"))
                            Linha.Peso = If(drLinha("Peso") Is DBNull.Value, Nothing, drLinha("Peso"))
                            Linha.Comprimento = If(drLinha("Comprimento") Is DBNull.Value, Nothing, drLinha("Comprimento"))
                            Linha.Largura = If(drLinha("Largura") Is DBNull.Value, Nothing, drLinha("Largura"))
                            Linha.Altura = If(drLinha("Altura") Is DBNull.Value, Nothing, drLinha("Altura"))
                            Linha.Preco = If(drLinha("Preco") Is DBNull.Value, Nothing, drLinha("Preco"))
                            Linha.PesoV = If(drLinha("PesoV") Is DBNull.Value, Nothing, drLinha("PesoV"))
                            CartaPorte.Pacotes.Add(Linha)
                        Next
                        CartasPorte.Add(CartaPorte)
                    Next
                End If
            End If
        End Using
        Return CartasPorte
    End Function

    ''' <summary>
    ''' Stores the pickup number and date recorded against an external consignment note through
    ''' Alterar_CP_Recolha_Dados, identified by Carta_Porte and Serie.
    ''' </summary>
    Sub RegistarRecolhaExterna(ByVal CartaPorte As clsCartas_Porte)
        Using cn As New SqlConnection(StringCnn)
            cn.Open()
            Using cmd As New SqlCommand("Alterar_CP_Recolha_Dados", cn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Carta_Porte", CartaPorte.Carta_Porte)
                cmd.Parameters.AddWithValue("@Serie", CartaPorte.Serie)
                cmd.Parameters.AddWithValue("@N_Recolha", CartaPorte.N_Recolha)
                cmd.Parameters.AddWithValue("@Data_Recolha", CartaPorte.Data_Recolha)
                ' The two other procedure parameters are always sent as NULL, so this call never
                ' sets them.
                cmd.Parameters.AddWithValue("@N_Carta_Porte_Recolha", DBNull.Value)
                cmd.Parameters.AddWithValue("@Data_Chegada_Recolha", DBNull.Value)
                cmd.ExecuteNonQuery()
                cn.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Reads the available volume types through getTiposVolumeRecolha and maps them to
    ''' RecolhaVolume objects.
    ''' </summary>
    Function getTiposVolume() As List(Of RecolhaVolume)
        Using dt As New DataTable
            Using cn As New SqlConnection(StringCnn)
                cn.Open()
                Using da As New SqlDataAdapter("getTiposVolumeRecolha", cn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.Fill(dt)
                    cn.Close()
                End Using
            End Using
            ' The list is built before the Using block disposes the DataTable, so the returned
            ' objects do not depend on the table.
            Return getLista(Of RecolhaVolume)(dt)
        End Using
    End Function

#Region "Recolhas Estafeta"
    ''' <summary>
    ''' Assigns a pickup to a courier by passing the assignment's pickup, courier, route, default
    ''' flag, read flag and operator straight to RegistarRecolhaEstafeta.
    ''' </summary>
    Sub AtribuirEstafeta(ByVal registo As AtribuirRecolhaEstafeta)
        Using cn As New SqlConnection(StringCnn)
            cn.Open()
            Using cmd As New SqlCommand("RegistarRecolhaEstafeta", cn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Recolha", registo.Recolha)
                cmd.Parameters.AddWithValue("@Estafeta", registo.Estafeta)
                cmd.Parameters.AddWithValue("@Rota", registo.Rota)
                cmd.Parameters.AddWithValue("@PorDefeito", registo.PorDefeito)
                cmd.Parameters.AddWithValue("@EstafetaLeitura", registo.Lido)
                cmd.Parameters.AddWithValue("@Operador", registo.Operador)
                cmd.ExecuteNonQuery()
                cn.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Lists a courier's pickups for a date, with addresses and volumes. The read flag and operator
    ''' go to verRecolhasEstafeta along with the query, and the two result sets are combined the
    ''' same way as in the daily list.
    ''' </summary>
    Function Lista(ByVal Estafeta As String, ByVal Data As Date, ByVal MarcarLido As Boolean, ByVal Operador As String) As List(Of Recolha)
        Dim Recolhas = New List(Of Recolha)
        Using ds As New DataSet
            Using cn As New SqlConnection(StringCnn)
                cn.Open()
                Using da As New SqlDataAdapter("verRecolhasEstafeta", cn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Estafeta", Estafeta)
                    da.SelectCommand.Parameters.AddWithValue("@Data", Data)
                    ' MarcarLido and Operador are parameters of the read procedure itself, so
                    ' whatever it does with them happens in the same call as the query.
                    da.SelectCommand.Parameters.AddWithValue("@MarcarLido", MarcarLido)
                    da.SelectCommand.Parameters.AddWithValue("@Operador", Operador)
                    da.Fill(ds)
                    cn.Close()
                End Using
            End Using
            Recolhas = getLista(Of Recolha)(ds.Tables(0))
            Dim Volumes = getLista(Of RecolhaVolume)(ds.Tables(1))
            For Each rec In Recolhas
                Dim drs = From dr In ds.Tables(0) Where dr("ID") = rec.ID
                If drs.Count > 0 Then
                    Using dt = drs.CopyToDataTable
                        rec.MoradaEntrega = getFicha(Of clsMorada)(dt, "MoradaEntrega_")
                        rec.MoradaRecolha = getFicha(Of clsMorada)(dt, "MoradaRecolha_")
                    End Using
                End If
                rec.Volumes = (From x In Volumes Where x.Recolha = rec.ID Select x).ToList
            Next
        End Using
        Return Recolhas
    End Function

    ''' <summary>
    ''' Loads the pickups named in a list of identifiers, with addresses and volumes, by sending the
    ''' whole list as one serialized parameter instead of making one call per pickup.
    ''' </summary>
    Function Lista(ByVal Recolhas As List(Of String), ByVal Operador As String) As List(Of Recolha)
        Dim ListaRecolhas = New List(Of Recolha)
        Using ds As New DataSet
            Using cn As New SqlConnection(StringCnn)
                cn.Open()
                Using da As New SqlDataAdapter("verRecolhasDados", cn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    ' An empty list is still serialized and sent; what comes back then depends on
                    ' verRecolhasDados.
                    da.SelectCommand.Parameters.AddWithValue("@Recolhas", TextFormatHelper.SerializeObject(Recolhas))
                    da.SelectCommand.Parameters.AddWithValue("@Operador", Operador)
                    da.Fill(ds)
                    cn.Close()
                End Using
            End Using
            ListaRecolhas = getLista(Of Recolha)(ds.Tables(0))
            Dim Volumes = getLista(Of RecolhaVolume)(ds.Tables(1))
            For Each rec In ListaRecolhas
                Dim drs = From dr In ds.Tables(0) Where dr("ID") = rec.ID
                If drs.Count > 0 Then
                    Using dt = drs.CopyToDataTable
                        rec.MoradaEntrega = getFicha(Of clsMorada)(dt, "MoradaEntrega_")
                        rec.MoradaRecolha = getFicha(Of clsMorada)(dt, "MoradaRecolha_")
                    End Using
                End If
                rec.Volumes = (From x In Volumes Where x.Recolha = rec.ID Select x).ToList
            Next
        End Using
        Return ListaRecolhas
    End Function

    ''' <summary>
    ''' Returns the courier report rows unmapped, straight from verRecolhasEstafetaReport. The
    ''' DataTable is created here and not disposed, so the caller owns it.
    ''' </summary>
    Function ListaReport(ByVal Estafeta As String, ByVal Data As Date, ByVal MarcarLido As Boolean, ByVal Operador As String) As DataTable
        Dim dt As New DataTable
        Using cn As New SqlConnection(StringCnn)
            cn.Open()
            Using da As New SqlDataAdapter("verRecolhasEstafetaReport", cn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.Parameters.AddWithValue("@Estafeta", Estafeta)
                da.SelectCommand.Parameters.AddWithValue("@Data", Data)
                da.SelectCommand.Parameters.AddWithValue("@MarcarLido", MarcarLido)
                da.SelectCommand.Parameters.AddWithValue("@Operador", Operador)
                da.Fill(dt)
                cn.Close()
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Records a change of courier for one pickup, passing the pickup ID, the new courier and the
    ''' operator to RegistarRecolhaAlteracaoEstafeta.
    ''' </summary>
    Sub RegistarRecolhaAlteracaoEstafeta(ByVal Recolha As Guid, ByVal Estafeta As String, ByVal Operador As String)
        Using cn As New SqlConnection(StringCnn)
            cn.Open()
            Using cmd As New SqlCommand("RegistarRecolhaAlteracaoEstafeta", cn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Recolha", Recolha)
                cmd.Parameters.AddWithValue("@Estafeta", Estafeta)
                cmd.Parameters.AddWithValue("@Operador", Operador)
                cmd.ExecuteNonQuery()
                cn.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Marks several pickups as read in one call by serializing the GUID list into a single
    ''' parameter.
    ''' </summary>
    Sub MarcarComoLida(ByVal Recolhas As List(Of Guid))
        Using cn As New SqlConnection(StringCnn)
            cn.Open()
            Using cmd As New SqlCommand("MarcarRecolhasComoLidas", cn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Recolhas", TextFormatHelper.SerializeObject(Recolhas))
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Lists the pickups currently associated with a courier through getEstafetaRecolhas, mapped
    ''' without addresses or volumes.
    ''' </summary>
    Function getEstafetaRecolhas(ByVal Estafeta As String) As List(Of Recolha)
        Using dt As New DataTable
            Using cn As New SqlConnection(StringCnn)
                cn.Open()
                Using da As New SqlDataAdapter("getEstafetaRecolhas", cn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Estafeta", Estafeta)
                    da.Fill(dt)
                End Using
            End Using
            Return getLista(Of Recolha)(dt)
        End Using
    End Function

    ''' <summary>
    ''' Registers a batch of pickups by serializing the whole list into one parameter, so the batch
    ''' goes to RegistarRecolhas in a single statement.
    ''' </summary>
    Sub RegistarRecolhas(ByVal Recolhas As List(Of RegistoRecolha))
        Using cn As New SqlConnection(StringCnn)
            cn.Open()
            Using cmd As New SqlCommand("RegistarRecolhas", cn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Recolhas", TextFormatHelper.SerializeObject(Recolhas))
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub


    ''' <summary>
    ''' Sends a batch of pickup transfers as one serialized parameter to
    ''' RegistarTransferenciaRecolhas in a single call.
    ''' </summary>
    Sub TransferirRecolhas(ByVal Transferencias As List(Of RecolhaTransferencia))
        Using cn As New SqlConnection(StringCnn)
            cn.Open()
            Using cmd As New SqlCommand("RegistarTransferenciaRecolhas", cn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Recolhas", TextFormatHelper.SerializeObject(Transferencias))
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Records that the listed pickups were read, sending the identifier list serialized as one
    ''' parameter to RegistarRecolhasLeitura.
    ''' </summary>
    Sub RegistarLeitura(ByVal recolhas As List(Of String))
        Using cn As New SqlConnection(StringCnn)
            cn.Open()
            Using cmd As New SqlCommand("RegistarRecolhasLeitura", cn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Recolhas", TextFormatHelper.SerializeObject(recolhas))
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub
#End Region

End Class
