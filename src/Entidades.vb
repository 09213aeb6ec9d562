Imports Classes
Imports Transportes.Global.Common.TextFormat
Imports System.Data.SqlClient
''' <summary>
''' Data-access class for entities: each public method opens its own SqlConnection on StringCnn,
''' calls one stored procedure and maps the result sets into Classes objects with getFicha, getLista
''' and NullValue. Write methods run inside a SqlTransaction and commit only after the command
''' returns. The exceptions are EliminarAnexo, EliminarTabelasEntidade, InserirAnexo and
''' InserirRegisto, which call the procedure without an explicit transaction.
''' </summary>
Public Class Entidades
    Inherits dalBase

    ''' <summary>
    ''' Shared slot for the single instance; it stays Nothing until the first GetInstance call fills
    ''' it.
    ''' </summary>
    Private Shared MinhaInstancia As Entidades

    ''' <summary>
    ''' será retornada sempre a mesma instância da classe Singleton
    ''' </summary>

    Public Shared Function GetInstance() As Entidades
        ' The instance is created lazily on the first call, and every later call returns that same
        ' object.
        If (MinhaInstancia Is Nothing) Then
            MinhaInstancia = New Entidades()
        End If
        Return MinhaInstancia
    End Function

    ''' <summary>
    ''' Sends the whole Entidade as one serialized text parameter, so what gets stored depends on
    ''' what TextFormatHelper.SerializeObject emits for it and on how GravarEntidade reads it back.
    ''' </summary>
    Public Sub Gravar(umaEntidade As Entidade)

        Using Cnn As New SqlConnection(StringCnn)

            Cnn.Open()
            Using Trn = Cnn.BeginTransaction
                Using Cmd As New SqlCommand("GravarEntidade", Cnn, Trn)

                    Cmd.CommandType = CommandType.StoredProcedure
                    Cmd.Parameters.AddWithValue("@umaEntidade", TextFormatHelper.SerializeObject(umaEntidade))

                    Cmd.ExecuteNonQuery()

                End Using
                ' Commit is reached only when ExecuteNonQuery did not throw; on an exception the
                ' Using disposes the uncommitted transaction, which rolls it back in ADO.NET.
                Trn.Commit()
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Deletes by entity Guid and passes the operator name along to the procedure, using the same
    ''' open, transaction and commit sequence as Gravar.
    ''' </summary>
    Public Sub Eliminar(Entidade As Guid, Operador As String)

        Using Cnn As New SqlConnection(StringCnn)

            Cnn.Open()
            Using Trn = Cnn.BeginTransaction
                Using Cmd As New SqlCommand("eliminarEntidade", Cnn, Trn)

                    Cmd.CommandType = CommandType.StoredProcedure
                    Cmd.Parameters.AddWithValue("@Entidade", Entidade)
                    Cmd.Parameters.AddWithValue("@Operador", Operador)
                    Cmd.ExecuteNonQuery()

                End Using
                Trn.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Maps the multi-result DataSet returned by getEntidade or getEntidadeCodigo into one
    ''' Entidade, where each property is tied to a fixed table index. Reordering the procedure's
    ''' result sets would silently put data into the wrong properties.
    ''' </summary>
    Public Function CarregarDadosEntidade(Dados As DataSet) As Entidade
        Dim Result As Entidade = Nothing

        ' Needs at least twelve tables (indexes 0 to 11) and a header row in table 0; with eleven
        ' tables, or an empty table 0, the method returns Nothing without reading anything.
        If (Not Dados Is Nothing) AndAlso (Dados.Tables.Count > 11) AndAlso (Dados.Tables(0).Rows.Count > 0) Then

            ' getFicha can itself yield Nothing, which is why the nested check follows before the
            ' child collections are filled.
            Result = getFicha(Of Entidade)(Dados.Tables(0), "")

            If Not Result Is Nothing Then

                With Result

                    ' Each Area value is converted to a Char array and rebuilt as a new String,
                    ' one list entry per row of table 1.
                    .AreasNegocio = (From x In Dados.Tables(1) Select New String(CType(x("Area"), Char()))).ToList
                    ' Only the first row of table 2 becomes the single full address with all
                    ' contact fields. FirstOrDefault leaves Morada as Nothing when that table is
                    ' empty.
                    .Morada = (From x As DataRow In Dados.Tables(2)
                               Select New EntidadeMorada With {.Entidade = NullValue(x("Entidade")),
                                                               .Tipo = CType(NullValue(x("Tipo")), TiposMorada),
                                                               .Descricao = NullValue(x("Descricao")),
                                                               .Morada = New clsMorada With {.Morada = NullValue(x("Morada")),
                                                                                             .Nome = NullValue(x("Nome")),
                                                                                             .Contacto = NullValue(x("Contacto")),
                                                                                             .Telefone = NullValue(x("Telefone")),
                                                                                             .Telemovel = NullValue(x("Telemovel")),
                                                                                             .Morada1 = NullValue(x("Morada1")),
                                                                                             .Morada2 = NullValue(x("Morada2")),
                                                                                             .CodigoPostal = NullValue(x("CodigoPostal")),
                                                                                             .Cidade = NullValue(x("Cidade")),
                                                                                             .Pais = NullValue(x("Pais")),
                                                                                             .Estado = NullValue(x("Estado")),
                                                                                             .Email = NullValue(x("Email"))}}).FirstOrDefault

                    ' The address list from table 3 carries only the key in clsMorada.Morada. The
                    ' full details of one of these addresses are loaded later by getMorada, using
                    ' Entidade, Tipo and that key.
                    .Moradas = (From x As DataRow In Dados.Tables(3)
                                Select New EntidadeMorada With {.Entidade = NullValue(x("Entidade")),
                                                                .Tipo = CType(NullValue(x("Tipo")), TiposMorada),
                                                                .Descricao = NullValue(x("Descricao")),
                                                                .Morada = New clsMorada With {.Morada = NullValue(x("Morada"))}}).ToList

                    ' Each meeting keeps only its key and date, read from table 4.
                    .Reunioes = (From x In Dados.Tables(4)
                                 Select New Reuniao With {.Reuniao = NullValue(x("Reuniao")),
                                                          .DataReuniao = NullValue(x("DataReuniao"))}).ToList

                    ' Tables 5, 6, 8 and 11 become lists through getLista, while tables 7 and 9 go
                    ' through getFicha, so ContasExternas and FichaDataBase hold a single object
                    ' each.
                    .Tabelas = getLista(Of EntidadeAnexo)(Dados.Tables(5), "")

                    .Servicos = getLista(Of clsClienteServico)(Dados.Tables(6), "")

                    .ContasExternas = getFicha(Of EntidadeContaExterna)(Dados.Tables(7), "")

                    .Utilizadores = getLista(Of clsUtilizadores)(Dados.Tables(8), "")

                    .FichaDataBase = getFicha(Of DataBaseFicha)(Dados.Tables(9), "")

                    ' Builds file names from the Ficheiro column of table 10 in the same
                    ' Char-array way as AreasNegocio above.
                    .LinksDataBase = (From x In Dados.Tables(10).Rows Select New String(CType(x("Ficheiro"), Char()))).ToList

                    .DiasRecolha = getLista(Of UtilizadorDiaRecolha)(Dados.Tables(11), "")

                End With
            End If
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Loads an entity by its Guid; the connection closes before mapping, and the DataSet stays
    ''' alive until CarregarDadosEntidade has finished with it.
    ''' </summary>
    Public Function Ficha(Entidade As Guid) As Classes.Entidade
        Using Dados As New DataSet
            Using Connection As New SqlConnection(StringCnn)
                Connection.Open()
                Using mAdapter As New SqlDataAdapter("getEntidade", Connection)
                    mAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                    mAdapter.SelectCommand.Parameters.AddWithValue("@Entidade", Entidade)
                    mAdapter.Fill(Dados)
                End Using
            End Using
            ' Mapping runs outside the connection block, so the database connection is already
            ' released while the object graph is built.
            Return CarregarDadosEntidade(Dados)
        End Using
    End Function

    ''' <summary>
    ''' Same loading path as the Guid overload, but the lookup goes through getEntidadeCodigo by
    ''' code, and the same twelve-table requirement applies.
    ''' </summary>
    Public Function Ficha(Codigo As String) As Classes.Entidade
        Using Dados As New DataSet
            Using Connection As New SqlConnection(StringCnn)
                Connection.Open()
                Using mAdapter As New SqlDataAdapter("getEntidadeCodigo", Connection)
                    mAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                    mAdapter.SelectCommand.Parameters.AddWithValue("@Codigo", Codigo)
                    mAdapter.Fill(Dados)
                End Using
            End Using
            Return CarregarDadosEntidade(Dados)
        End Using
    End Function


    ''' <summary>
    ''' Parameterless list; the bracketed procedure name is plain SQL identifier quoting and
    ''' resolves to the same name as without brackets.
    ''' </summary>
    Public Function ListaEntidadesApoioCliente() As List(Of EntidadeLista)
        Using mTable As New DataTable
            Using Connection As New SqlConnection(StringCnn)
                Connection.Open()
                Using mAdapter As New SqlDataAdapter("[getEntidadesApoioCliente]", Connection)
                    mAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                    mAdapter.Fill(mTable)
                End Using
            End Using
            Return getLista(Of EntidadeLista)(mTable, "")
        End Using
    End Function


    Public Function ListaExtra(Tipo As TiposEntidade?) As List(Of EntidadeLista)
        Using mTable As New DataTable
            Using Connection As New SqlConnection(StringCnn)
                Connection.Open()
                Using mAdapter As New SqlDataAdapter("getEntidades", Connection)
                    mAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                    ' A Nothing filter reaches the procedure through NullValueDB rather than as a
                    ' raw nullable value.
                    mAdapter.SelectCommand.Parameters.AddWithValue("@Tipo", NullValueDB(Tipo))
                    mAdapter.Fill(mTable)
                End Using
            End Using
            Return getLista(Of EntidadeLista)(mTable, "")
        End Using
    End Function


    ''' <summary>
    ''' Same procedure and parameter as ListaExtra, but each row is mapped into a full Entidade.
    ''' </summary>
    Public Function Lista(Tipo As TiposEntidade?) As List(Of Entidade)
        Using mTable As New DataTable
            Using Connection As New SqlConnection(StringCnn)
                Connection.Open()
                Using mAdapter As New SqlDataAdapter("getEntidades", Connection)
                    mAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                    mAdapter.SelectCommand.Parameters.AddWithValue("@Tipo", NullValueDB(Tipo))
                    mAdapter.Fill(mTable)
                End Using
            End Using
            Return getLista(Of Entidade)(mTable, "")
        End Using
    End Function

    ''' <summary>
    ''' Same shape as Lista, but it reads from getEntidadesAtuaisEAntigos.
    ''' </summary>
    Public Function ListaAtuaisEAntigos(Tipo As TiposEntidade?) As List(Of Entidade)
        Using mTable As New DataTable
            Using Connection As New SqlConnection(StringCnn)
                Connection.Open()
                Using mAdapter As New SqlDataAdapter("getEntidadesAtuaisEAntigos", Connection)
                    mAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                    mAdapter.SelectCommand.Parameters.AddWithValue("@Tipo", NullValueDB(Tipo))
                    mAdapter.Fill(mTable)
                End Using
            End Using
            Return getLista(Of Entidade)(mTable, "")
        End Using
    End Function

    ''' <summary>
    ''' Returns Nothing, not an empty list, when the procedure yields no rows, so callers must check
    ''' for Nothing before iterating.
    ''' </summary>
    Public Function AreasNegocio() As List(Of String)
        Dim Result As List(Of String) = Nothing
        Using mTable As New DataTable
            Using Connection As New SqlConnection(StringCnn)
                Connection.Open()
                Using mAdapter As New SqlDataAdapter("getAreasNegocio", Connection)
                    mAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                    mAdapter.Fill(mTable)
                End Using
            End Using
            If Not mTable Is Nothing AndAlso mTable.Rows.Count > 0 Then
                Result = (From x In mTable.Rows Select New String(CType(x("Area"), Char()))).ToList
            End If
        End Using
        Return Result
    End Function


    ''' <summary>
    ''' Looks up one address by Entidade, Tipo and the key in umaMorada.Morada.Morada, so
    ''' umaMorada.Morada must already be set. It then overwrites that property on the same object it
    ''' returns.
    ''' </summary>
    Public Function getMorada(umaMorada As EntidadeMorada) As EntidadeMorada
        Using mTable As New DataTable
            Using Connection As New SqlConnection(StringCnn)
                Connection.Open()
                Using mAdapter As New SqlDataAdapter("getEntidadeMorada", Connection)
                    mAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                    mAdapter.SelectCommand.Parameters.AddWithValue("@Entidade", umaMorada.Entidade)
                    mAdapter.SelectCommand.Parameters.AddWithValue("@Tipo", umaMorada.Tipo)
                    mAdapter.SelectCommand.Parameters.AddWithValue("@Morada", umaMorada.Morada.Morada)
                    mAdapter.Fill(mTable)
                End Using
            End Using
            With umaMorada

                ' Only the first matching row is used. With no match, Morada becomes Nothing, and
                ' the key that was passed in no longer sits on the object.
                .Morada = (From x As DataRow In mTable
                           Select New clsMorada With {.Morada = NullValue(x("Morada")),
                                                      .Nome = NullValue(x("Nome")),
                                                      .Contacto = NullValue(x("Contacto")),
                                                      .Telefone = NullValue(x("Telefone")),
                                                      .Telemovel = NullValue(x("Telemovel")),
                                                      .Morada1 = NullValue(x("Morada1")),
                                                      .Morada2 = NullValue(x("Morada2")),
                                                      .CodigoPostal = NullValue(x("CodigoPostal")),
                                                      .Cidade = NullValue(x("Cidade")),
                                                      .Pais = NullValue(x("Pais")),
                                                      .Estado = NullValue(x("Estado")),
                                                      .Email = NullValue(x("Email"))}).FirstOrDefault

            End With
            Return umaMorada
        End Using
    End Function

    ''' <summary>
    ''' Insert or update of one address; the procedure returns the address key, which is written
    ''' back into the object.
    ''' </summary>
    Public Sub GravarMorada(umaMorada As EntidadeMorada)

        Using Cnn As New SqlConnection(StringCnn)

            Cnn.Open()
            Using Trn = Cnn.BeginTransaction
                Using Cmd As New SqlCommand("GravarEntidadeMorada", Cnn, Trn)

                    Cmd.CommandType = CommandType.StoredProcedure
                    Cmd.Parameters.AddWithValue("@Entidade", NullValueDB(umaMorada.Entidade))
                    Cmd.Parameters.AddWithValue("@Descricao", NullValueDB(umaMorada.Descricao))
                    Cmd.Parameters.AddWithValue("@Tipo", NullValueDB(umaMorada.Tipo))
                    Cmd.Parameters.AddWithValue("@Morada", NullValueDB(umaMorada.Morada.Morada))
                    Cmd.Parameters.AddWithValue("@Nome", umaMorada.Morada.Nome)
                    Cmd.Parameters.AddWithValue("@Contacto", NullValueDB(umaMorada.Morada.Contacto))
                    Cmd.Parameters.AddWithValue("@Telefone", NullValueDB(umaMorada.Morada.Telefone))
                    Cmd.Parameters.AddWithValue("@Telemovel", NullValueDB(umaMorada.Morada.Telemovel))
                    Cmd.Parameters.AddWithValue("@Morada1", umaMorada.Morada.Morada1)
                    Cmd.Parameters.AddWithValue("@Morada2", NullValueDB(umaMorada.Morada.Morada2))
                    Cmd.Parameters.AddWithValue("@CodigoPostal", umaMorada.Morada.CodigoPostal)
                    Cmd.Parameters.AddWithValue("@Cidade", umaMorada.Morada.Cidade)
                    Cmd.Parameters.AddWithValue("@Pais", NullValueDB(umaMorada.Morada.Pais))
                    Cmd.Parameters.AddWithValue("@Estado", NullValueDB(umaMorada.Morada.Estado))
                    Cmd.Parameters.AddWithValue("@Email", NullValueDB(umaMorada.Morada.Email))
                    ' ExecuteScalar reads the first column of the first row. For an address saved
                    ' for the first time, this gives the object the key the database assigned.
                    umaMorada.Morada.Morada = Cmd.ExecuteScalar
                    ' Novo is cleared before Commit, right after the scalar comes back.
                    umaMorada.Novo = False
                End Using
                Trn.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Deletes the address identified by Entidade, Tipo and key. Whatever the procedure returns as
    ''' a scalar, or Nothing if it returns no rows, replaces the key on the object.
    ''' </summary>
    Public Sub EliminarMorada(umaMorada As EntidadeMorada)

        Using Cnn As New SqlConnection(StringCnn)

            Cnn.Open()
            Using Trn = Cnn.BeginTransaction
                Using Cmd As New SqlCommand("eliminarEntidadeMorada", Cnn, Trn)

                    Cmd.CommandType = CommandType.StoredProcedure
                    Cmd.Parameters.AddWithValue("@Entidade", umaMorada.Entidade)
                    Cmd.Parameters.AddWithValue("@Tipo", umaMorada.Tipo)
                    Cmd.Parameters.AddWithValue("@Morada", umaMorada.Morada.Morada)
                    umaMorada.Morada.Morada = Cmd.ExecuteScalar

                End Using
                Trn.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Plain lookup list mapped directly by getLista.
    ''' </summary>
    Public Function getMetodosEntrada() As List(Of MetodoEntrada)
        Using mTable As New DataTable
            Using Connection As New SqlConnection(StringCnn)
                Connection.Open()
                Using mAdapter As New SqlDataAdapter("getMetodosEntrada", Connection)
                    mAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                    mAdapter.Fill(mTable)
                End Using
            End Using
            Return getLista(Of MetodoEntrada)(mTable, "")
        End Using
    End Function


    ''' <summary>
    ''' Records a client-conversion request for the entity. ExistePedidoConversaoCliente and
    ''' ListaPedidoConversaoCliente read requests through their own procedures.
    ''' </summary>
    Public Sub PedidoConversaoCliente(Entidade As Guid, Operador As String)

        Using Cnn As New SqlConnection(StringCnn)

            Cnn.Open()
            Using Trn = Cnn.BeginTransaction
                Using Cmd As New SqlCommand("inserirPedidoConversaoEntidadeCliente", Cnn, Trn)

                    Cmd.CommandType = CommandType.StoredProcedure
                    Cmd.Parameters.AddWithValue("@Entidade", Entidade)
                    Cmd.Parameters.AddWithValue("@Operador", Operador)
                    Cmd.ExecuteNonQuery()

                End Using
                Trn.Commit()
            End Using
        End Using
    End Sub


    ''' <summary>
    ''' Converts the entity under the given client code, together with a freshly generated password.
    ''' </summary>
    Public Sub ConverterCliente(Entidade As Guid, CodigoCliente As String, Operador As String)

        ' The password is generated once, before the connection opens, so the same value feeds
        ' both @Password and its SHA hash. The value is not returned to the caller.
        Dim vPassword As String = RandomPassword.Generate()

        Using Cnn As New SqlConnection(StringCnn)

            Cnn.Open()
            Using Trn = Cnn.BeginTransaction
                Using Cmd As New SqlCommand("ConverterEntidadeCliente", Cnn, Trn)

                    Cmd.CommandType = CommandType.StoredProcedure
                    Cmd.Parameters.AddWithValue("@Entidade", Entidade)
                    Cmd.Parameters.AddWithValue("@CodigoCliente", CodigoCliente)
                    Cmd.Parameters.AddWithValue("@Password", vPassword)
                    Cmd.Parameters.AddWithValue("@EncriptPassword", Seguranca.Hash(vPassword, "SHA"))
                    Cmd.Parameters.AddWithValue("@Operador", Operador)
                    Cmd.ExecuteNonQuery()

                End Using
                Trn.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Converts a record identified by ID, passing the entity code and Filial to
    ''' ConverterRegistoEntidade in one committed transaction.
    ''' </summary>
    Public Sub ConverterRegisto(ID As Guid, CodigoEntidade As String, Filial As String)

        Using Cnn As New SqlConnection(StringCnn)

            Cnn.Open()
            Using Trn = Cnn.BeginTransaction
                Using Cmd As New SqlCommand("ConverterRegistoEntidade", Cnn, Trn)

                    Cmd.CommandType = CommandType.StoredProcedure
                    Cmd.Parameters.AddWithValue("@ID", ID)
                    Cmd.Parameters.AddWithValue("@Codigo", CodigoEntidade)
                    Cmd.Parameters.AddWithValue("@Filial", Filial)
                    Cmd.ExecuteNonQuery()

                End Using
                Trn.Commit()
            End Using
        End Using
    End Sub


    ''' <summary>
    ''' Reads a single scalar; the method returns True only when it is greater than zero. For
    ''' example, 3 gives True and 0 gives False.
    ''' </summary>
    Public Function ExistePedidoConversaoCliente() As Boolean

        Using Connection As New SqlConnection(StringCnn)
            Connection.Open()
            Using mCmd As New SqlCommand("ExistePedidoConversaoCliente", Connection)
                mCmd.CommandType = CommandType.StoredProcedure

                Return (mCmd.ExecuteScalar > 0)

            End Using
        End Using
    End Function


    ''' <summary>
    ''' The DataTable is created outside any Using block and handed back undisposed, so the caller
    ''' owns it. Its columns are whatever ListaPedidoConversaoCliente returns.
    ''' </summary>
    Public Function ListaPedidoConversaoCliente() As DataTable

        Dim mTable As New DataTable

        Using Connection As New SqlConnection(StringCnn)
            Connection.Open()
            Using mAdapter As New SqlDataAdapter("ListaPedidoConversaoCliente", Connection)
                mAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                mAdapter.Fill(mTable)
            End Using
        End Using

        Return mTable

    End Function


    ''' <summary>
    ''' Only the attachment key is sent; the other fields of umAnexo are not used here.
    ''' </summary>
    Public Sub EliminarAnexo(umAnexo As EntidadeAnexo)

        Using Connection As New SqlConnection(StringCnn)
            Connection.Open()
            Using mCmd As New SqlCommand("EliminarAnexo", Connection)
                mCmd.CommandType = CommandType.StoredProcedure
                mCmd.Parameters.AddWithValue("@Anexo", umAnexo.Anexo)
                mCmd.ExecuteNonQuery()
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Removes the price tables for one entity code and service, passing the operator name along;
    ''' it runs without an explicit transaction.
    ''' </summary>
    Public Sub EliminarTabelasEntidade(Codigo As String, Servico As String, Operador As String)

        Using Connection As New SqlConnection(StringCnn)
            Connection.Open()
            Using mCmd As New SqlCommand("EliminarEntidadeTabelas", Connection)
                mCmd.CommandType = CommandType.StoredProcedure
                mCmd.Parameters.AddWithValue("@Codigo", Codigo)
                mCmd.Parameters.AddWithValue("@Servico", Servico)
                mCmd.Parameters.AddWithValue("@Operador", Operador)
                mCmd.ExecuteNonQuery()
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Builds the price structure for one service and entity from five result sets. The flat rows
    ''' of table 0 are folded into a Tipo, then Zona, then Pacote hierarchy, and each Pacote holds
    ''' its weight and price list. Indexes 0 to 4 must all exist.
    ''' </summary>
    Public Function getServicoPesosECustosAdicionaisEntidade(Servico As String, Codigo As String) As EntidadeServicoPrecos
        Using mDataSet As New DataSet

            Using Connection As New SqlConnection(StringCnn)
                Connection.Open()
                Using mAdapter As New SqlDataAdapter("getServicoPesosECustosAdicionaisEntidade", Connection)
                    mAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                    mAdapter.SelectCommand.Parameters.AddWithValue("@Servico", Servico)
                    mAdapter.SelectCommand.Parameters.AddWithValue("@Codigo", Codigo)
                    mAdapter.Fill(mDataSet)
                End Using
            End Using

            Dim Result = New EntidadeServicoPrecos With {.Tipos = New List(Of TipoZona)}

            ' Example: rows (T1,Z1,P1,1), (T1,Z1,P1,2) and (T1,Z2,P1,1) give one TipoZona with
            ' zones Z1 and Z2. P1 under Z1 gets two weights, and P1 under Z2 gets one.
            For Each x In getLista(Of ServicoZonaPacotePesos)(mDataSet.Tables(0), "")

                ' The lookup queries below compare against uma, the current row typed as
                ' ServicoZonaPacotePesos.
                Dim uma As ServicoZonaPacotePesos = x

                ' A linear search through the types found so far, so the output keeps the order in
                ' which each Tipo first appears in table 0.
                Dim mTipo = (From y In Result.Tipos
                             Where y.Tipo = uma.Tipo
                             Select y).FirstOrDefault
                If mTipo Is Nothing Then
                    ' Names and descriptions come from the first row that introduces each Tipo;
                    ' later rows for the same Tipo do not change them.
                    mTipo = New TipoZona With {.Tipo = uma.Tipo, .Descricao = uma.TipoNome}
                    mTipo.Zonas = New List(Of ZonaPacotes)
                    Result.Tipos.Add(mTipo)
                End If
                Dim mZona = (From y In mTipo.Zonas
                             Where y.Zona = uma.Zona
                             Select y).FirstOrDefault
                ' A zone is identified only within its type, so the same Zona value under two
                ' different types produces two separate ZonaPacotes.
                If mZona Is Nothing Then
                    mZona = New ZonaPacotes With {.Zona = uma.Zona, .Nome = uma.ZonaNome}
                    mZona.ServicoZona = uma.ServicoZona
                    mZona.Pacotes = New List(Of PacotePesos)
                    mTipo.Zonas.Add(mZona)
                End If

                Dim mPacote = (From y In mZona.Pacotes
                               Where y.Pacote = uma.Pacote
                               Select y).FirstOrDefault
                ' ServicoPacote, PrecoAdicional and ValorMinimoVolume are taken from the first row
                ' of each package; values on later rows for that package are ignored.
                If mPacote Is Nothing Then
                    mPacote = New PacotePesos With {.Pacote = uma.Pacote, .Nome = uma.PacoteNome}
                    mPacote.ServicoPacote = uma.ServicoPacote
                    mPacote.PrecoAdicional = uma.PrecoAdicional
                    mPacote.ValorMinimoVolume = uma.ValorMinimoVolume
                    mPacote.Pesos = New List(Of PesoPreco)
                    mZona.Pacotes.Add(mPacote)
                End If
                ' Every row adds exactly one weight entry, so duplicate rows produce duplicate
                ' PesoPreco entries.
                mPacote.Pesos.Add(New PesoPreco With {.Peso = uma.Peso, .Valor = uma.Valor})

            Next

            Result.CustosAdicionais = getLista(Of CustoAdicionalPreco)(mDataSet.Tables(1), "")
            ' Only the Valor of the first row is read. An empty table 2 or table 3 leaves
            ' Volumetria or TaxaCombustivel as Nothing.
            Result.Volumetria = If(mDataSet.Tables(2).Rows.Count > 0, mDataSet.Tables(2).Rows(0)("Valor"), Nothing)
            Result.TaxaCombustivel = If(mDataSet.Tables(3).Rows.Count > 0, mDataSet.Tables(3).Rows(0)("Valor"), Nothing)
            ' Extra volume types come straight from table 4, with no grouping.
            Result.TipoVolumesExtras = getLista(Of ServicoTipoVolumeExtra)(mDataSet.Tables(4), "")

            Return Result

        End Using
    End Function


    ''' <summary>
    ''' Inserts or saves an attachment; a missing key is passed through NullValueDB, and the scalar
    ''' the procedure returns becomes umAnexo.Anexo.
    ''' </summary>
    Public Sub InserirAnexo(umAnexo As EntidadeAnexo)

        Using Connection As New SqlConnection(StringCnn)
            Connection.Open()
            Using mCmd As New SqlCommand("gravarAnexo", Connection)
                mCmd.CommandType = CommandType.StoredProcedure
                mCmd.Parameters.AddWithValue("@Entidade", umAnexo.Entidade)
                mCmd.Parameters.AddWithValue("@Anexo", NullValueDB(umAnexo.Anexo))
                mCmd.Parameters.AddWithValue("@Tipo", umAnexo.Tipo)
                mCmd.Parameters.AddWithValue("@Nome", umAnexo.Nome)
                mCmd.Parameters.AddWithValue("@Caminho", umAnexo.Caminho)
                umAnexo.Anexo = mCmd.ExecuteScalar

            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Sends the name, NIF and Particular, and flattens the single address at Registo.Morada.Morada
    ''' into individual parameters, so Registo.Morada and its inner clsMorada must both be set.
    ''' </summary>
    Public Function InserirRegisto(Registo As Entidade) As Boolean

        Using Connection As New SqlConnection(StringCnn)
            Connection.Open()
            Using mCmd As New SqlCommand("Inserir_Registo_Clientes", Connection)
                mCmd.CommandType = CommandType.StoredProcedure
                mCmd.Parameters.AddWithValue("@Nome", Registo.Nome)
                mCmd.Parameters.AddWithValue("@Morada", Registo.Morada.Morada.Morada1)
                mCmd.Parameters.AddWithValue("@CodigoPostal", Registo.Morada.Morada.CodigoPostal)
                mCmd.Parameters.AddWithValue("@Localidade", Registo.Morada.Morada.Cidade)
                mCmd.Parameters.AddWithValue("@pais", Registo.Morada.Morada.Pais)
                mCmd.Parameters.AddWithValue("@telefone", Registo.Morada.Morada.Telefone)
                mCmd.Parameters.AddWithValue("@email", Registo.Morada.Morada.Email)
                mCmd.Parameters.AddWithValue("@contacto", Registo.Morada.Morada.Contacto)
                mCmd.Parameters.AddWithValue("@NIF", Registo.NIF)
                mCmd.Parameters.AddWithValue("@Particular", Registo.Particular)

                mCmd.ExecuteNonQuery()
                ' True is the only value this method returns; a failure surfaces as an exception
                ' from ExecuteNonQuery instead of False.
                Return True

            End Using
        End Using
    End Function

    ''' <summary>
    ''' Unlike AreasNegocio, this returns an empty list rather than Nothing when there are no rows,
    ''' because the query runs unconditionally.
    ''' </summary>
    Public Function getListaSituacoes() As List(Of String)
        Dim Result As List(Of String) = Nothing
        Using mTable As New DataTable
            Using Connection As New SqlConnection(StringCnn)
                Connection.Open()
                Using mAdapter As New SqlDataAdapter("getListaEntidadesSituacoes", Connection)
                    mAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                    mAdapter.Fill(mTable)
                End Using
            End Using
            Result = (From x In mTable.Rows Select New String(CType(x.item("Situacao"), Char()))).ToList
        End Using
        Return Result
    End Function


    ''' <summary>
    ''' Groups the entity's price rows by service, producing one EntidadeServicoPrecos per service.
    ''' Here table 2 holds extra volume types, and Volumetria and TaxaCombustivel are not filled,
    ''' unlike in getServicoPesosECustosAdicionaisEntidade.
    ''' </summary>
    Public Function getTabelas(Codigo As String) As List(Of EntidadeServicoPrecos)
        Using mDataSet As New DataSet


            Using Connection As New SqlConnection(StringCnn)
                Connection.Open()
                Using mAdapter As New SqlDataAdapter("getEntidadeTabelas", Connection)
                    mAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                    mAdapter.SelectCommand.Parameters.AddWithValue("@Codigo", Codigo)
                    mAdapter.Fill(mDataSet)
                End Using
            End Using


            Dim Result As New List(Of EntidadeServicoPrecos)

            Dim mZonaPacotesPesos As List(Of ServicoZonaPacotePesos) = getLista(Of ServicoZonaPacotePesos)(mDataSet.Tables(0), "")
            Dim mCustosAdicionaisPreco As List(Of CustoAdicionalPreco) = getLista(Of CustoAdicionalPreco)(mDataSet.Tables(1), "")
            Dim mTZeV As List(Of ServicoTipoVolumeExtra) = getLista(Of ServicoTipoVolumeExtra)(mDataSet.Tables(2), "")

            ' Distinct keeps the first-appearance order of the service values in table 0, so the
            ' result list follows that order.
            For Each Servico In (From x In mZonaPacotesPesos Select s = x.Servico).Distinct.ToList

                Dim mServico As String = Servico

                Dim mResult As New EntidadeServicoPrecos With {.Tipos = New List(Of TipoZona)}
                ' The row match lowercases both sides, so rows whose Servico differs only in
                ' letter case are grouped under the current service.
                For Each x In (From y In mZonaPacotesPesos Where y.Servico.ToLower = mServico.ToLower).ToList

                    Dim uma As ServicoZonaPacotePesos = x
                    mResult.Servico = mServico
                    ' Servico and ServicoNome are reassigned on every matching row, so the name
                    ' from the last matching row is kept.
                    mResult.ServicoNome = uma.ServicoNome

                    Dim mTipo = (From y In mResult.Tipos
                                 Where y.Tipo = uma.Tipo
                                 Select y).FirstOrDefault
                    ' The same Tipo, Zona and Pacote folding as
                    ' getServicoPesosECustosAdicionaisEntidade, restarted for each service so that
                    ' hierarchies never mix across services.
                    If mTipo Is Nothing Then
                        mTipo = New TipoZona With {.Tipo = uma.Tipo, .Descricao = uma.TipoNome}
                        mTipo.Zonas = New List(Of ZonaPacotes)
                        mResult.Tipos.Add(mTipo)
                    End If
                    Dim mZona = (From y In mTipo.Zonas
                                 Where y.Zona = uma.Zona
                                 Select y).FirstOrDefault
                    If mZona Is Nothing Then
                        mZona = New ZonaPacotes With {.Zona = uma.Zona, .Nome = uma.ZonaNome}
                        mZona.ServicoZona = uma.ServicoZona
                        mZona.Pacotes = New List(Of PacotePesos)
                        mTipo.Zonas.Add(mZona)
                    End If

                    Dim mPacote = (From y In mZona.Pacotes
                                   Where y.Pacote = uma.Pacote
                                   Select y).FirstOrDefault
                    If mPacote Is Nothing Then
                        mPacote = New PacotePesos With {.Pacote = uma.Pacote, .Nome = uma.PacoteNome}
                        mPacote.ServicoPacote = uma.ServicoPacote
                        mPacote.PrecoAdicional = uma.PrecoAdicional
                        mPacote.ValorMinimoVolume = uma.ValorMinimoVolume
                        mPacote.Pesos = New List(Of PesoPreco)
                        mZona.Pacotes.Add(mPacote)
                    End If
                    mPacote.Pesos.Add(New PesoPreco With {.Peso = uma.Peso, .Valor = uma.Valor})
                Next
                ' Extra costs and volume types are matched to the service by lowercased name. A
                ' cost whose service has no rows in table 0 ends up in no result.
                mResult.CustosAdicionais = (From x In mCustosAdicionaisPreco Where x.Servico.ToLower = mServico.ToLower).ToList
                mResult.TipoVolumesExtras = (From x In mTZeV Where x.Servico.ToLower = mServico.ToLower).ToList

                Result.Add(mResult)
            Next
            Return Result
        End Using
    End Function
End Class
