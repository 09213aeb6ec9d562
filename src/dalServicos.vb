' Data access for transport services and their price tables. Each public method opens its own SQL
' Server connection or uses DALConn's shared database object, calls one named stored procedure,
' and either maps the returned rows into clsServicos and related objects or sends an object
' serialized by TextFormatHelper as a single parameter. Callers reach it through the instance from
' GetInstance, and no state is kept between calls apart from that instance. Saves of whole objects
' (services, package weights, zones) run inside a local transaction that is committed after the
' procedure returns, while the other writes run without one. Several reads index the procedure's
' result sets by position, so a procedure's table order and the mapping code must change together.
Imports System.Data.SqlClient
Imports Transportes.Global.Common.TextFormat
Imports Transportes.Global.Common
Imports System.Collections.Generic
Imports System
Imports Classes
Imports System.Data

''' <summary>
''' Declares no instance fields; the only field is the shared instance, so each call's result
''' depends only on its arguments and the database.
''' </summary>
Public Class dalServicos
    Inherits dalBase

#Region "Construtor da classe"
    'As funções principais para gerir os servicos respetivos.

    Private Shared MinhaInstancia As dalServicos
#End Region

#Region "Propriedades"

#End Region

    ''' <summary>
    ''' Creates the instance stored in MinhaInstancia on the first call and returns that same object
    ''' on every later call. No constructor is declared, so the implicit public New still works, and
    ''' a separately created instance behaves the same because the class holds no instance data.
    ''' </summary>
    Public Shared Function GetInstance() As dalServicos
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New dalServicos()
        End If
        Return MinhaInstancia
    End Function

#Region "Atualizar Base de Dados"

    ''' <summary>
    ''' Sends the whole service as one serialized parameter. The Novo flag that Inserir or Alterar
    ''' sets travels inside that payload, along with every other property that TextFormatHelper
    ''' serializes.
    ''' </summary>
    Public Sub Gravar(umServico As clsServicos)

        Using cn As New SqlClient.SqlConnection(DALConn.StringCnn)
            cn.Open()

            ' If ExecuteNonQuery throws, Commit is never reached, and disposing the uncommitted
            ' transaction rolls it back, so the procedure's work in this transaction is discarded.
            Using t As SqlClient.SqlTransaction = cn.BeginTransaction

                Using cmd As New SqlClient.SqlCommand("gravarServico", cn, t)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@umServico", TextFormatHelper.SerializeObject(Of clsServicos)(umServico))   'Serializar objeto
                    cmd.ExecuteNonQuery()
                End Using

                ' Commit runs only after the procedure has returned without error.
                t.Commit()

            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Sets Novo to True on the caller's own object before saving, so the flag stays True on that
    ''' object after the call.
    ''' </summary>
    Public Sub Inserir(umServico As clsServicos)
        umServico.Novo = True
        Gravar(umServico)
    End Sub

    ''' <summary>
    ''' Deletes by service code through the shared database object, which builds and runs the
    ''' command, so no connection is opened here. Unlike Gravar, no local transaction wraps the
    ''' call.
    ''' </summary>
    Public Sub Eliminar(Servico As String)

        Using cmd = DALConn.defaultDB.GetStoredProcCommand("Eliminar_Servico")
            DALConn.defaultDB.AddInParameter(cmd, "Servico", DbType.String, Servico)
            DALConn.defaultDB.ExecuteNonQuery(cmd)
        End Using

    End Sub


    ''' <summary>
    ''' Sets Novo to False on the caller's object and saves it through the same path as Inserir.
    ''' </summary>
    Public Sub Alterar(umServico As clsServicos)
        umServico.Novo = False
        Gravar(umServico)
    End Sub

#End Region

#Region "Obter Listas"

    ''' <summary>
    ''' Reads every row of ver_Servicos into a new clsServicos. Nullable text and numeric columns
    ''' become Nothing when NULL, and flag columns become False. ModoFaturacao is assigned directly
    ''' with no DBNull check. Cobranca is not read, so it keeps the clsServicos default. Lista_2
    ''' uses the same procedure and also fills Cobranca.
    ''' </summary>
    Public Function Lista() As List(Of clsServicos)
        'Métodos para preencher uma lista com todos os servicos da base de dados
        Dim myLista As New List(Of clsServicos)

        Using dr As IDataReader = DALConn.defaultDB.ExecuteReader("ver_Servicos")
            ' A Nothing reader skips the loop, so the caller gets an empty list instead of
            ' Nothing.
            If Not dr Is Nothing Then
                Do While dr.Read
                    Dim oT As New clsServicos()
                    ' IIf is an ordinary function: both branches are evaluated for every field,
                    ' and the result is an Object that is converted to the property's type on
                    ' assignment. It is used here only for the value it returns.
                    oT.Servico = IIf(dr("Servico") Is DBNull.Value, Nothing, dr("Servico"))
                    oT.Nome = IIf(dr("Nome") Is DBNull.Value, Nothing, dr("Nome"))
                    oT.Descricao = IIf(dr("Descricao") Is DBNull.Value, Nothing, dr("Descricao"))
                    oT.Tipo = IIf(dr("Tipo") Is DBNull.Value, Nothing, dr("Tipo"))
                    oT.Conversao = IIf(dr("Conversao") Is DBNull.Value, Nothing, dr("Conversao"))
                    oT.Taxa_Combustivel = IIf(dr("Taxa_Combustivel") Is DBNull.Value, Nothing, dr("Taxa_Combustivel"))
                    oT.Peso_Max = IIf(dr("Peso_Max") Is DBNull.Value, Nothing, dr("Peso_Max"))
                    oT.Largura_MAX = IIf(dr("Largura_MAX") Is DBNull.Value, Nothing, dr("Largura_MAX"))
                    oT.Altura_MAX = IIf(dr("Altura_MAX") Is DBNull.Value, Nothing, dr("Altura_MAX"))
                    oT.Comprimento_MAX = IIf(dr("Comprimento_MAX") Is DBNull.Value, Nothing, dr("Comprimento_MAX"))
                    oT.Empresa = IIf(dr("Empresa") Is DBNull.Value, Nothing, dr("Empresa"))
                    oT.Empresa_Servico = IIf(dr("Empresa_Servico") Is DBNull.Value, Nothing, dr("Empresa_Servico"))
                    oT.Recolha_Entrega = IIf(dr("Recolha_Entrega") Is DBNull.Value, Nothing, dr("Recolha_Entrega"))
                    oT.N_Volumes_MAX = IIf(dr("N_Volumes_MAX") Is DBNull.Value, Nothing, dr("N_Volumes_MAX"))
                    oT.Volumetria_MAX = IIf(dr("Volumetria_MAX") Is DBNull.Value, Nothing, dr("Volumetria_MAX"))
                    oT.Peso_Max_CP = IIf(dr("Peso_Max_CP") Is DBNull.Value, Nothing, dr("Peso_Max_CP"))
                    oT.Volumetria_Max_CP = IIf(dr("Volumetria_Max_CP") Is DBNull.Value, Nothing, dr("Volumetria_Max_CP"))
                    ' Boolean columns fall back to False instead of Nothing, so a NULL flag reads
                    ' the same as an explicit false.
                    oT.Entrega_Sabado = IIf(dr("Entrega_Sabado") Is DBNull.Value, False, dr("Entrega_Sabado"))
                    oT.ModoFaturacao = dr("ModoFaturacao")
                    oT.AgendamentoEntrega = IIf(dr("AgendamentoEntrega") Is DBNull.Value, False, dr("AgendamentoEntrega"))
                    oT.Ativo = IIf(dr("Ativo") Is DBNull.Value, False, dr("Ativo"))
                    oT.DAC = IIf(dr("DAC") Is DBNull.Value, False, dr("DAC"))
                    oT.AgendamentoRecolha = IIf(dr("AgendamentoRecolha") Is DBNull.Value, False, dr("AgendamentoRecolha"))
                    oT.ForcaMedidas = IIf(dr("ForcaMedidas") Is DBNull.Value, False, dr("ForcaMedidas"))
                    oT.Seguro = IIf(dr("Seguro") Is DBNull.Value, False, dr("Seguro"))
                    oT.ServicoTaxa = IIf(dr("ServicoTaxa") Is DBNull.Value, Nothing, dr("ServicoTaxa"))
                    ' The perimeter columns fall back to 0 instead of Nothing when NULL.
                    oT.PerimetroMAX = If(dr("PerimetroMAX") Is DBNull.Value, 0, dr("PerimetroMAX"))
                    ' The column goes through CShort before the cast to the enum. A NULL becomes
                    ' 0, the enum's zero value, and a stored 2 becomes the
                    ' PerimetroFormulasCalculo member whose value is 2.
                    oT.PerimetroFormulaCalculo = CType(CShort(If(dr("PerimetroFormulaCalculo") Is DBNull.Value, 0, dr("PerimetroFormulaCalculo"))), PerimetroFormulasCalculo)
                    oT.Perimetro = If(dr("Perimetro") Is DBNull.Value, 0, dr("Perimetro"))
                    myLista.Add(oT)
                Loop
            End If
        End Using

        Return myLista
    End Function

    ''' <summary>
    ''' Returns one string per row of ver_Servicos_precos_empresa for the given service and client,
    ''' taken from each row's Servico column. An empty result gives an empty list, and a NULL
    ''' Servico becomes an empty string because DBNull.ToString returns one.
    ''' </summary>
    Public Function ListaEmpresasPrecos(Servico As String, Cliente As String) As List(Of String)
        'Métodos para preencher uma lista com todos as empresas com precos para o servico indicado
        Dim myLista As New List(Of String)

        ' The connection closes as soon as Fill returns. The strings are then built from the table
        ' held in memory.
        Using myDt As New DataTable()
            Using cn As New SqlClient.SqlConnection(DALConn.StringCnn)
                cn.Open()
                Using da As New SqlClient.SqlDataAdapter("ver_Servicos_precos_empresa", cn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Servico", Servico)
                    da.SelectCommand.Parameters.AddWithValue("@Cliente", Cliente)
                    da.Fill(myDt)
                End Using
            End Using

            ' Strings are added in the order the procedure returns its rows. No duplicates are
            ' removed.
            For Each dr As DataRow In myDt.Rows
                myLista.Add(dr("Servico").ToString())
            Next
        End Using

        Return myLista

    End Function

    ''' <summary>
    ''' Overload filtered by company. It fills a table from verServicosEmpresa and hands the table
    ''' to DALConn.getLista to build the list, so the procedure's columns determine what the objects
    ''' receive.
    ''' </summary>
    Public Function Lista(Empresa As String) As List(Of clsServicos)

        Using myDt As New DataTable()
            Using cn As New SqlClient.SqlConnection(DALConn.StringCnn)
                cn.Open()
                Using da As New SqlClient.SqlDataAdapter("verServicosEmpresa", cn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Empresa", Empresa)
                    da.Fill(myDt)
                End Using
            End Using

            Return DALConn.getLista(Of clsServicos)(myDt, String.Empty)

        End Using
    End Function

    ''' <summary>
    ''' Returns a paged, sorted and filtered list wrapped in clsJQLista. The generic Lista_Jq
    ''' procedure is told to query the Servicos table keyed on Servico, and the sort field,
    ''' direction and search field, text and condition are passed through unchanged.
    ''' </summary>
    Public Function Lista(Pagina As Int16, Tamanho As Int16, Campo_Ordenacao As String, Ordem As Boolean, Pesquisa_Campo As String, Pesquisa_Texto As String, Pesquisa_Condicao As String) As clsJQLista

        Dim myLista As clsJQLista = Nothing
        Using cmd = DALConn.defaultDB.GetStoredProcCommand("Lista_Jq")
            DALConn.defaultDB.AddInParameter(cmd, "Tabela", DbType.String, "Servicos")
            DALConn.defaultDB.AddInParameter(cmd, "Chave", DbType.String, "Servico")
            DALConn.defaultDB.AddInParameter(cmd, "Pagina", DbType.Int16, Pagina)
            DALConn.defaultDB.AddInParameter(cmd, "Tamanho", DbType.Int16, Tamanho)
            DALConn.defaultDB.AddInParameter(cmd, "Campo_Ordenacao", DbType.String, Campo_Ordenacao)
            ' Ordem is sent as 1 or 0 under DbType.Boolean.
            DALConn.defaultDB.AddInParameter(cmd, "Ordem", DbType.Boolean, If(Ordem, 1, 0))
            DALConn.defaultDB.AddInParameter(cmd, "Pesquisa_Campo", DbType.String, Pesquisa_Campo)
            DALConn.defaultDB.AddInParameter(cmd, "Pesquisa_Texto", DbType.String, Pesquisa_Texto)
            DALConn.defaultDB.AddInParameter(cmd, "Pesquisa_Condicao", DbType.String, Pesquisa_Condicao)
            Using ds As DataSet = DALConn.defaultDB.ExecuteDataSet(cmd)
                ' The page is filled only when the first table has at least one row. Any other
                ' outcome, including a missing DataSet or no tables, falls to the Else branch.
                If Not ds Is Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                    myLista = New clsJQLista

                    myLista.page = Pagina
                    myLista.records = ds.Tables(0).Rows(0)(0) 'Campo com o total de registos - Filtrado
                    ' The page count rounds up. With records 45 and Tamanho 20, the / operator
                    ' does floating division to give 2.25, so total is 3. With records 40, total
                    ' is exactly 2.
                    myLista.total = Math.Ceiling(myLista.records / Tamanho)
                    Dim tmpLinhas = New List(Of clsServicos)
                    ' Every row of the first table is mapped as a service. The mapping matches
                    ' Lista_2 except that ModoFaturacao is not read here.
                    For Each dr As DataRow In ds.Tables(0).Rows
                        Dim oT As New clsServicos()
                        oT.Servico = IIf(dr("Servico") Is DBNull.Value, Nothing, dr("Servico"))
                        oT.Nome = IIf(dr("Nome") Is DBNull.Value, Nothing, dr("Nome"))
                        oT.Descricao = IIf(dr("Descricao") Is DBNull.Value, Nothing, dr("Descricao"))
                        oT.Tipo = IIf(dr("Tipo") Is DBNull.Value, Nothing, dr("Tipo"))
                        oT.Conversao = IIf(dr("Conversao") Is DBNull.Value, Nothing, dr("Conversao"))
                        oT.Taxa_Combustivel = IIf(dr("Taxa_Combustivel") Is DBNull.Value, Nothing, dr("Taxa_Combustivel"))
                        oT.Peso_Max = IIf(dr("Peso_Max") Is DBNull.Value, Nothing, dr("Peso_Max"))
                        oT.Largura_MAX = IIf(dr("Largura_MAX") Is DBNull.Value, Nothing, dr("Largura_MAX"))
                        oT.Altura_MAX = IIf(dr("Altura_MAX") Is DBNull.Value, Nothing, dr("Altura_MAX"))
                        oT.Comprimento_MAX = IIf(dr("Comprimento_MAX") Is DBNull.Value, Nothing, dr("Comprimento_MAX"))
                        oT.Empresa = IIf(dr("Empresa") Is DBNull.Value, Nothing, dr("Empresa"))
                        oT.Empresa_Servico = IIf(dr("Empresa_Servico") Is DBNull.Value, Nothing, dr("Empresa_Servico"))
                        oT.Recolha_Entrega = IIf(dr("Recolha_Entrega") Is DBNull.Value, Nothing, dr("Recolha_Entrega"))
                        oT.N_Volumes_MAX = IIf(dr("N_Volumes_MAX") Is DBNull.Value, Nothing, dr("N_Volumes_MAX"))
                        oT.Volumetria_MAX = IIf(dr("Volumetria_MAX") Is DBNull.Value, Nothing, dr("Volumetria_MAX"))
                        oT.Peso_Max_CP = IIf(dr("Peso_Max_CP") Is DBNull.Value, Nothing, dr("Peso_Max_CP"))
                        oT.Volumetria_Max_CP = IIf(dr("Volumetria_Max_CP") Is DBNull.Value, Nothing, dr("Volumetria_Max_CP"))
                        oT.Entrega_Sabado = IIf(dr("Entrega_Sabado") Is DBNull.Value, False, dr("Entrega_Sabado"))
                        oT.Cobranca = IIf(dr("Cobranca") Is DBNull.Value, False, dr("Cobranca"))
                        ' These two lines use If instead of IIf, which evaluates only the chosen
                        ' branch, but the stored value is the same.
                        oT.AgendamentoEntrega = If(dr("AgendamentoEntrega") Is DBNull.Value, False, dr("AgendamentoEntrega"))
                        oT.Ativo = If(dr("Ativo") Is DBNull.Value, False, dr("Ativo"))
                        oT.DAC = IIf(dr("DAC") Is DBNull.Value, False, dr("DAC"))
                        oT.AgendamentoRecolha = IIf(dr("AgendamentoRecolha") Is DBNull.Value, False, dr("AgendamentoRecolha"))
                        oT.ForcaMedidas = IIf(dr("ForcaMedidas") Is DBNull.Value, False, dr("ForcaMedidas"))
                        oT.Seguro = IIf(dr("Seguro") Is DBNull.Value, False, dr("Seguro"))
                        oT.ServicoTaxa = IIf(dr("ServicoTaxa") Is DBNull.Value, Nothing, dr("ServicoTaxa"))
                        oT.PerimetroMAX = If(dr("PerimetroMAX") Is DBNull.Value, 0, dr("PerimetroMAX"))
                        oT.PerimetroFormulaCalculo = CType(CShort(If(dr("PerimetroFormulaCalculo") Is DBNull.Value, 0, dr("PerimetroFormulaCalculo"))), PerimetroFormulasCalculo)
                        oT.Perimetro = If(dr("Perimetro") Is DBNull.Value, 0, dr("Perimetro"))
                        tmpLinhas.Add(oT)
                    Next
                    ' rows is assigned only in this branch.
                    myLista.rows = tmpLinhas
                Else
                    ' When no rows come back, the result is an empty page 1 with zero records and
                    ' zero pages, and rows keeps whatever default clsJQLista gives it.
                    myLista = New clsJQLista
                    myLista.page = 1
                    myLista.records = 0
                    myLista.total = 0
                End If
            End Using
        End Using

        Return myLista
    End Function

    ''' <summary>
    ''' Uses the same procedure and the same null handling as the parameterless Lista, and also
    ''' reads Cobranca.
    ''' </summary>
    Public Function Lista_2() As List(Of clsServicos)
        Dim myLista As New List(Of clsServicos)

        Using dr As IDataReader = DALConn.defaultDB.ExecuteReader("ver_Servicos")
            If Not dr Is Nothing Then
                Do While dr.Read
                    Dim oT As New clsServicos()
                    oT.Servico = IIf(dr("Servico") Is DBNull.Value, Nothing, dr("Servico"))
                    oT.Nome = IIf(dr("Nome") Is DBNull.Value, Nothing, dr("Nome"))
                    oT.Descricao = IIf(dr("Descricao") Is DBNull.Value, Nothing, dr("Descricao"))
                    oT.Tipo = IIf(dr("Tipo") Is DBNull.Value, Nothing, dr("Tipo"))
                    oT.Conversao = IIf(dr("Conversao") Is DBNull.Value, Nothing, dr("Conversao"))
                    oT.Taxa_Combustivel = IIf(dr("Taxa_Combustivel") Is DBNull.Value, Nothing, dr("Taxa_Combustivel"))
                    oT.Peso_Max = IIf(dr("Peso_Max") Is DBNull.Value, Nothing, dr("Peso_Max"))
                    oT.Largura_MAX = IIf(dr("Largura_MAX") Is DBNull.Value, Nothing, dr("Largura_MAX"))
                    oT.Altura_MAX = IIf(dr("Altura_MAX") Is DBNull.Value, Nothing, dr("Altura_MAX"))
                    oT.Comprimento_MAX = IIf(dr("Comprimento_MAX") Is DBNull.Value, Nothing, dr("Comprimento_MAX"))
                    oT.Empresa = IIf(dr("Empresa") Is DBNull.Value, Nothing, dr("Empresa"))
                    oT.Empresa_Servico = IIf(dr("Empresa_Servico") Is DBNull.Value, Nothing, dr("Empresa_Servico"))
                    oT.Recolha_Entrega = IIf(dr("Recolha_Entrega") Is DBNull.Value, Nothing, dr("Recolha_Entrega"))
                    oT.N_Volumes_MAX = IIf(dr("N_Volumes_MAX") Is DBNull.Value, Nothing, dr("N_Volumes_MAX"))
                    oT.Volumetria_MAX = IIf(dr("Volumetria_MAX") Is DBNull.Value, Nothing, dr("Volumetria_MAX"))
                    oT.Peso_Max_CP = IIf(dr("Peso_Max_CP") Is DBNull.Value, Nothing, dr("Peso_Max_CP"))
                    oT.Volumetria_Max_CP = IIf(dr("Volumetria_Max_CP") Is DBNull.Value, Nothing, dr("Volumetria_Max_CP"))
                    oT.Entrega_Sabado = IIf(dr("Entrega_Sabado") Is DBNull.Value, False, dr("Entrega_Sabado"))
                    oT.Cobranca = IIf(dr("Cobranca") Is DBNull.Value, False, dr("Cobranca"))
                    ' As in Lista, ModoFaturacao is assigned without a DBNull check.
                    oT.ModoFaturacao = dr("ModoFaturacao")
                    oT.AgendamentoEntrega = If(dr("AgendamentoEntrega") Is DBNull.Value, False, dr("AgendamentoEntrega"))
                    oT.Ativo = If(dr("Ativo") Is DBNull.Value, False, dr("Ativo"))
                    oT.DAC = IIf(dr("DAC") Is DBNull.Value, False, dr("DAC"))
                    oT.AgendamentoRecolha = IIf(dr("AgendamentoRecolha") Is DBNull.Value, False, dr("AgendamentoRecolha"))
                    oT.ForcaMedidas = IIf(dr("ForcaMedidas") Is DBNull.Value, False, dr("ForcaMedidas"))
                    oT.Seguro = IIf(dr("Seguro") Is DBNull.Value, False, dr("Seguro"))
                    oT.ServicoTaxa = IIf(dr("ServicoTaxa") Is DBNull.Value, Nothing, dr("ServicoTaxa"))
                    oT.PerimetroMAX = If(dr("PerimetroMAX") Is DBNull.Value, 0, dr("PerimetroMAX"))
                    oT.PerimetroFormulaCalculo = CType(CShort(If(dr("PerimetroFormulaCalculo") Is DBNull.Value, 0, dr("PerimetroFormulaCalculo"))), PerimetroFormulasCalculo)
                    oT.Perimetro = If(dr("Perimetro") Is DBNull.Value, 0, dr("Perimetro"))
                    myLista.Add(oT)
                Loop
            End If

        End Using

        Return myLista
    End Function

    ''' <summary>
    ''' Lists active services from verServicosAtivos, with no filter argument. The table is
    ''' converted by DALConn.getLista after the connection has closed.
    ''' </summary>
    Public Function ListaAtivos() As List(Of clsServicos)
        Using myDt As New DataTable()
            Using cn As New SqlClient.SqlConnection(DALConn.StringCnn)
                cn.Open()
                Using da As New SqlClient.SqlDataAdapter("verServicosAtivos", cn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.Fill(myDt)
                End Using
            End Using
            Return DALConn.getLista(Of clsServicos)(myDt, String.Empty)
        End Using
    End Function

    ''' <summary>
    ''' Lists the active services for one client, from verServicosAtivosCliente.
    ''' </summary>
    Public Function ListaServicosAtivosCliente(Cliente As String) As List(Of clsServicos)

        Using myDt As New DataTable()
            Using cn As New SqlClient.SqlConnection(DALConn.StringCnn)
                cn.Open()
                Using da As New SqlClient.SqlDataAdapter("verServicosAtivosCliente", cn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Cliente", Cliente)
                    da.Fill(myDt)
                End Using
            End Using
            Return DALConn.getLista(Of clsServicos)(myDt, String.Empty)
        End Using

    End Function

    ''' <summary>
    ''' Expects verServicosAtivosETiposDeVolumes to return two result sets: services first, then
    ''' service and volume-type pairs. Each service receives the volume types whose Servico matches
    ''' its own code after ToLower on both sides, so codes differing only in letter case pair up.
    ''' </summary>
    Public Function ListaAtivosETiposDeVolumes() As List(Of clsServicos)

        Dim returnLista As List(Of clsServicos) = Nothing

        Using myDS As New DataSet
            Using cn As New SqlClient.SqlConnection(DALConn.StringCnn)
                cn.Open()
                Using da As New SqlClient.SqlDataAdapter("verServicosAtivosETiposDeVolumes", cn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.Fill(myDS)
                End Using
            End Using
            returnLista = DALConn.getLista(Of clsServicos)(myDS.Tables(0), String.Empty)
            Dim myListTipoVolume = DALConn.getLista(Of ServicoTipoVolumeExtra)(myDS.Tables(1), String.Empty)
            ' When the volume-type table is empty, TiposVolumesDisponiveis is left untouched on
            ' every service. When it has rows, each service gets a new list, which is empty if
            ' none of the rows match it.
            If Not returnLista Is Nothing AndAlso Not myListTipoVolume Is Nothing AndAlso myListTipoVolume.Count > 0 Then
                If returnLista.Count > 0 Then
                    returnLista.ForEach(Sub(Servico)
                                            ' Each matching row becomes a clsTipos_Pacote with
                                            ' Pacote taken from TipoVolume and Descricao from
                                            ' TipoVolumeNome. The whole volume list is scanned
                                            ' once per service, so the work grows with services
                                            ' times volume rows.
                                            Servico.TiposVolumesDisponiveis = (From x In myListTipoVolume Where x.Servico.ToLower = Servico.Servico.ToLower Select New clsTipos_Pacote With {.Pacote = x.TipoVolume, .Descricao = x.TipoVolumeNome}).ToList()
                                        End Sub)
                End If
            End If
        End Using

        Return returnLista
    End Function

    ''' <summary>
    ''' Same as ListaAtivosETiposDeVolumes, with the same two result sets, case-insensitive matching
    ''' and empty-table behaviour, but restricted to one client through
    ''' verServicosAtivosETiposDeVolumesCliente.
    ''' </summary>
    Public Function ListaAtivosETiposDeVolumesCliente(Cliente As String) As List(Of clsServicos)
        Dim returnLista As List(Of clsServicos) = Nothing

        Using myDS As New DataSet
            Using cn As New SqlClient.SqlConnection(DALConn.StringCnn)
                cn.Open()
                Using da As New SqlClient.SqlDataAdapter("verServicosAtivosETiposDeVolumesCliente", cn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Cliente", Cliente)
                    da.Fill(myDS)
                End Using
            End Using
            returnLista = DALConn.getLista(Of clsServicos)(myDS.Tables(0), String.Empty)
            Dim myListTipoVolume = DALConn.getLista(Of ServicoTipoVolumeExtra)(myDS.Tables(1), String.Empty)
            If Not returnLista Is Nothing AndAlso Not myListTipoVolume Is Nothing AndAlso myListTipoVolume.Count > 0 Then
                If returnLista.Count > 0 Then
                    returnLista.ForEach(Sub(Servico)
                                            Servico.TiposVolumesDisponiveis = (From x In myListTipoVolume Where x.Servico.ToLower = Servico.Servico.ToLower Select New clsTipos_Pacote With {.Pacote = x.TipoVolume, .Descricao = x.TipoVolumeNome}).ToList()
                                        End Sub)
                End If
            End If
        End Using

        Return returnLista
    End Function

    ''' <summary>
    ''' Returns the raw first table from Ver_pais_servico for a country and client.
    ''' </summary>
    Public Function Servico_Pais(Pais As String, Cliente As String) As DataTable
        Dim Tabela As DataTable = Nothing

        Using cmd = DALConn.defaultDB.GetStoredProcCommand("Ver_pais_servico")
            ' An empty or Nothing country or client is sent as DBNull.Value, so the procedure sees
            ' SQL NULL instead of an empty string.
            DALConn.defaultDB.AddInParameter(cmd, "Pais", DbType.String, If(String.IsNullOrEmpty(Pais), DBNull.Value, Pais))
            DALConn.defaultDB.AddInParameter(cmd, "Cliente", DbType.String, If(String.IsNullOrEmpty(Cliente), DBNull.Value, Cliente))

            Using ds As DataSet = DALConn.defaultDB.ExecuteDataSet(cmd)
                ' If no tables come back, the result is Nothing. The reference to the first table
                ' is taken before the DataSet is disposed.
                If Not ds Is Nothing AndAlso ds.Tables.Count > 0 Then
                    Tabela = ds.Tables(0)
                End If
            End Using
        End Using

        Return Tabela
    End Function

#End Region

#Region "Pesquisas"

    ''' <summary>
    ''' Looks up the name of a service. Codigo is copied from the argument, not from the row. With
    ''' no matching row the result is a new clsSimples whose fields were never set, not Nothing, so
    ''' callers have to check its contents.
    ''' </summary>
    Public Function Pesquisa_Nome(Servico As String) As clsSimples
        Dim myServico As New clsSimples
        Using myDt As New DataTable()
            Using cn As New SqlClient.SqlConnection(DALConn.StringCnn)
                cn.Open()
                Using da As New SqlClient.SqlDataAdapter("verServicoNome", cn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Servico", Servico)
                    da.Fill(myDt)
                End Using
            End Using

            If Not myDt Is Nothing AndAlso myDt.Rows.Count > 0 Then
                myServico.Codigo = Servico
                myServico.Nome = IIf(myDt.Rows(0)("Nome") Is DBNull.Value, Nothing, myDt.Rows(0)("Nome"))
            End If

        End Using

        Return myServico

    End Function

    ''' <summary>
    ''' Loads one service with all its collections from ver_Servico, which returns result sets in a
    ''' fixed order: 0 the service, 1 packages, 2 package weights, 3 zones, 4 zone countries, 5 zone
    ''' postal codes, 6 additional costs, 7 extra volume types.
    ''' </summary>
    Public Function Ficha(Servico As String) As clsServicos
        '----------------------------------------------------
        '	Preencher dados do objeto com as respectivas colecções
        '----------------------------------------------------

        Dim myServico As clsServicos = Nothing

        Using myDS As New DataSet
            Using cn As New SqlClient.SqlConnection(DALConn.StringCnn)
                cn.Open()
                Using da As New SqlClient.SqlDataAdapter("ver_Servico", cn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Servico", Servico)
                    da.Fill(myDS)
                End Using
            End Using

            ' When the count check fails, or getFicha gives Nothing, none of the collections are
            ' built and the method returns Nothing.
            If Not myDS Is Nothing AndAlso myDS.Tables.Count > 6 Then
                myServico = DALConn.getFicha(Of clsServicos)(myDS.Tables(0), String.Empty)

                If Not myServico Is Nothing Then
                    Dim myListPacotesPesos = DALConn.getLista(Of ServicoPacotesPesos)(myDS.Tables(1), String.Empty)
                    For Each tmpPacoteServico In myListPacotesPesos
                        ' Weights join to packages on ServicoPacote through a late-bound Object
                        ' comparison, and each Peso goes through Convert.ToDecimal. A package with
                        ' no weight rows gets an empty list.
                        tmpPacoteServico.Pesos = (From x As DataRow In myDS.Tables(2) Where x("ServicoPacote") = tmpPacoteServico.ServicoPacote Select Convert.ToDecimal(x("Peso"))).ToList()
                    Next
                    myServico.Pacotes = myListPacotesPesos

                    Dim myListZonas = DALConn.getLista(Of ServicoZona)(myDS.Tables(3), String.Empty)
                    For Each tmpZonaServico In myListZonas
                        ' Countries and postal codes join to zones on ServicoZona. Each country
                        ' row becomes a clsPaises holding the code and name.
                        tmpZonaServico.Paises = (From x As DataRow In myDS.Tables(4) Where x("ServicoZona") = tmpZonaServico.ServicoZona Select New clsPaises With {.Pais = x("Pais"), .Nome = x("Nome")}).ToList()
                        ' Each CodigoPostal value is converted to a Char array and then into a new
                        ' String. A zone with no postal code rows gets an empty list.
                        tmpZonaServico.CodigosPostais = (From x As DataRow In myDS.Tables(5) Where x("ServicoZona") = tmpZonaServico.ServicoZona Select New String(CType(x("CodigoPostal"), Char()))).ToList()
                    Next
                    myServico.Zonas = myListZonas

                    ' Tables 6 and 7 are mapped directly into lists, with no join to the other
                    ' tables.
                    myServico.CustosAdicionais = DALConn.getLista(Of ServicoCustoAdicional)(myDS.Tables(6), String.Empty)
                    myServico.TipoVolumesExtras = DALConn.getLista(Of ServicoTipoVolumeExtra)(myDS.Tables(7), String.Empty)

                End If
            End If
        End Using

        Return myServico
    End Function

    ''' <summary>
    ''' Looks up a price. PaisDetinatario is sent as the Pais parameter and Tipo_Pacote as Pacote.
    ''' ExecuteScalar reads only the first column of the first row. With no rows it gives Nothing
    ''' and the method returns 0, so a missing price and a zero price look the same to callers.
    ''' </summary>
    Public Function Ver_Preco(Cliente As String, Servico As String, PaisDetinatario As String, Tipo_Pacote As String, Peso As Decimal, Tipo As String) As Decimal
        Using cmd = DALConn.defaultDB.GetStoredProcCommand("ver_Servico_Preco")
            DALConn.defaultDB.AddInParameter(cmd, "Cliente", DbType.String, Cliente)
            DALConn.defaultDB.AddInParameter(cmd, "Servico", DbType.String, Servico)
            DALConn.defaultDB.AddInParameter(cmd, "Pais", DbType.String, PaisDetinatario)
            DALConn.defaultDB.AddInParameter(cmd, "Pacote", DbType.String, Tipo_Pacote)
            DALConn.defaultDB.AddInParameter(cmd, "Peso", DbType.Decimal, Peso)
            DALConn.defaultDB.AddInParameter(cmd, "Tipo", DbType.String, Tipo)

            Dim returnObject = DALConn.defaultDB.ExecuteScalar(cmd)

            ' A NULL in the first cell comes back as DBNull, not Nothing, and also takes the 0
            ' branch.
            If Not returnObject Is Nothing AndAlso Not returnObject Is DBNull.Value Then
                ' The Object from the database is converted to Decimal, so a numeric cell such as
                ' 12.50 comes back as 12.50D.
                Return CType(returnObject, Decimal)
            Else
                Return 0
            End If

        End Using
    End Function

    ''' <summary>
    ''' Returns the client and zone assignments for one service from getServicoClientesZonas, mapped
    ''' by DALConn.getLista.
    ''' </summary>
    Public Function getServicoClientesZonas(servico As String) As List(Of clsZona_Clientes)
        Using myDt As New DataTable()
            Using cn As New SqlClient.SqlConnection(DALConn.StringCnn)
                cn.Open()
                Using da As New SqlClient.SqlDataAdapter("getServicoClientesZonas", cn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Servico", servico)
                    da.Fill(myDt)
                End Using
            End Using
            Return DALConn.getLista(Of clsZona_Clientes)(myDt, String.Empty)
        End Using
    End Function
#End Region

#Region "Adicionar/Alterar Tabelas Preço"

    ''' <summary>
    ''' Saves a package and its weights as one serialized parameter inside a local transaction. The
    ''' procedure's scalar result is written back into umRegisto.ServicoPacote, so afterwards the
    ''' caller's object carries the key that the database returned.
    ''' </summary>
    Public Sub GravarServicoPacotePesos(umRegisto As ServicoPacotesPesos)
        Using cn As New SqlClient.SqlConnection(DALConn.StringCnn)
            cn.Open()
            Using t As SqlClient.SqlTransaction = cn.BeginTransaction
                Using cmd As New SqlClient.SqlCommand("GravarServicoPacotePesos", cn, t)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@umRegisto", TextFormatHelper.SerializeObject(Of ServicoPacotesPesos)(umRegisto))   'Serializar objeto
                    ' CType to Long? turns a Nothing scalar, which is what a procedure returning
                    ' no rows gives, into a Nothing key.
                    umRegisto.ServicoPacote = CType(cmd.ExecuteScalar, Long?)
                End Using
                t.Commit()
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Deletes one service package by its key inside a local transaction.
    ''' </summary>
    Public Sub deleteServicoPacote(ServicoPacote As Long)
        Using cn As New SqlClient.SqlConnection(DALConn.StringCnn)
            cn.Open()
            Using t As SqlClient.SqlTransaction = cn.BeginTransaction
                Using cmd As New SqlClient.SqlCommand("deleteServicoPacote", cn, t)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@ServicoPacote", ServicoPacote)
                    ' ExecuteScalar is used only to run the procedure. Its result is discarded.
                    cmd.ExecuteScalar()
                End Using
                t.Commit()
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Same pattern as GravarServicoPacotePesos, but for a zone: it serializes the zone, writes the
    ''' returned key into umRegisto.ServicoZona and commits.
    ''' </summary>
    Public Sub GravarServicoZona(umRegisto As ServicoZona)
        Using cn As New SqlClient.SqlConnection(DALConn.StringCnn)
            cn.Open()
            Using t As SqlClient.SqlTransaction = cn.BeginTransaction
                Using cmd As New SqlClient.SqlCommand("GravarServicoZona", cn, t)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@umRegisto", TextFormatHelper.SerializeObject(Of ServicoZona)(umRegisto))   'Serializar objeto
                    umRegisto.ServicoZona = CType(cmd.ExecuteScalar, Long?)
                End Using
                t.Commit()
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Deletes one service zone by its key inside a local transaction, discarding the scalar
    ''' result.
    ''' </summary>
    Public Sub deleteServicoZona(ServicoZona As Long)
        Using cn As New SqlClient.SqlConnection(DALConn.StringCnn)
            cn.Open()
            Using t As SqlClient.SqlTransaction = cn.BeginTransaction
                Using cmd As New SqlClient.SqlCommand("deleteServicoZona", cn, t)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@ServicoZona", ServicoZona)
                    cmd.ExecuteScalar()
                End Using
                t.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Returns every billing mode row from getModosFaturacao, mapped by DALConn.getLista. It takes
    ''' no filter.
    ''' </summary>
    Public Function getModosFaturacao() As List(Of ModoFaturacao)
        Using myDt As New DataTable()
            Using cn As New SqlClient.SqlConnection(DALConn.StringCnn)
                cn.Open()
                Using da As New SqlClient.SqlDataAdapter("getModosFaturacao", cn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.Fill(myDt)
                End Using
            End Using
            Return DALConn.getLista(Of ModoFaturacao)(myDt, String.Empty)
        End Using
    End Function

    ''' <summary>
    ''' Returns the client's services as read from ver_Cliente_Servicos_Ativos, mapped into
    ''' clsClienteServico.
    ''' </summary>
    Public Function getServicosCliente(Cliente As String) As List(Of clsClienteServico)
        Using myDt As New DataTable()
            Using cn As New SqlClient.SqlConnection(DALConn.StringCnn)
                cn.Open()
                Using da As New SqlClient.SqlDataAdapter("ver_Cliente_Servicos_Ativos", cn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Cliente", Cliente)
                    da.Fill(myDt)
                End Using
            End Using
            Return DALConn.getLista(Of clsClienteServico)(myDt, String.Empty)
        End Using
    End Function


    ''' <summary>
    ''' Returns the full list of additional cost types from getCustosAdicionais.
    ''' </summary>
    Public Function getCustosAdicionais() As List(Of ServicoCustoAdicional)
        Using myDt As New DataTable()
            Using cn As New SqlClient.SqlConnection(DALConn.StringCnn)
                cn.Open()
                Using da As New SqlClient.SqlDataAdapter("getCustosAdicionais", cn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.Fill(myDt)
                End Using
            End Using
            Return DALConn.getLista(Of ServicoCustoAdicional)(myDt, String.Empty)
        End Using
    End Function

    ''' <summary>
    ''' Returns the services available to a client between an origin and a destination, each
    ''' carrying its volume types. Every argument, including ServicoAtual, passes through
    ''' DALConn.NullValueDB before being sent.
    ''' </summary>
    Public Function ServicosPaisCodigoPostal(PaisOrigem As String, PaisDestino As String, Cliente As String, CodigoPostalOrigem As String, CodigoPostalDestino As String, ServicoAtual As String) As List(Of clsServicos)
        Using myDS As New DataSet
            Using cn As New SqlClient.SqlConnection(DALConn.StringCnn)
                cn.Open()
                Using da As New SqlClient.SqlDataAdapter("getServicosDisponiveisClienteOrigemDestino", cn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Cliente", DALConn.NullValueDB(Cliente))
                    da.SelectCommand.Parameters.AddWithValue("@PaisOrigem", DALConn.NullValueDB(PaisOrigem))
                    da.SelectCommand.Parameters.AddWithValue("@CodigoPostalOrigem", DALConn.NullValueDB(CodigoPostalOrigem))
                    da.SelectCommand.Parameters.AddWithValue("@PaisDestino", DALConn.NullValueDB(PaisDestino))
                    da.SelectCommand.Parameters.AddWithValue("@CodigoPostalDestino", DALConn.NullValueDB(CodigoPostalDestino))
                    da.SelectCommand.Parameters.AddWithValue("@ServicoAtual", DALConn.NullValueDB(ServicoAtual))
                    da.Fill(myDS)
                End Using
            End Using
            ' The procedure must return two result sets: services, then service and volume-type
            ' pairs, as in ListaAtivosETiposDeVolumes.
            Dim returnLista = DALConn.getLista(Of clsServicos)(myDS.Tables(0), String.Empty)
            Dim myListTipoVolume = DALConn.getLista(Of ServicoTipoVolumeExtra)(myDS.Tables(1), String.Empty)
            ' Unlike ListaAtivosETiposDeVolumes, there is no count check here, so every service
            ' gets a list, empty when nothing matches. The method returns Nothing only when either
            ' getLista call gives Nothing.
            If Not returnLista Is Nothing AndAlso Not myListTipoVolume Is Nothing Then
                returnLista.ForEach(Sub(servico)
                                        servico.TiposVolumesDisponiveis = (From x In myListTipoVolume
                                                                           Where x.Servico.ToLower = servico.Servico.ToLower
                                                                           Select New clsTipos_Pacote With {.Pacote = x.TipoVolume, .Descricao = x.TipoVolumeNome}).ToList()
                                    End Sub)

                Return returnLista
            Else
                Return Nothing
            End If
        End Using
    End Function

    ''' <summary>
    ''' Builds a client's price tree for one service from five result sets: 0 flat price rows, 1
    ''' additional costs, 2 the volumetric value, 3 the fuel surcharge, 4 extra volume types.
    ''' </summary>
    Public Function getServicoPesosECustosAdicionais(Servico As String, Cliente As String) As ClienteServicoPrecos

        Using myDS As New DataSet

            Using cn As New SqlClient.SqlConnection(DALConn.StringCnn)
                cn.Open()
                Using da As New SqlClient.SqlDataAdapter("getServicoPesosECustosAdicionais", cn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Servico", Servico)
                    da.SelectCommand.Parameters.AddWithValue("@Cliente", Cliente)
                    da.Fill(myDS)
                End Using
            End Using

            Dim returnObj As New ClienteServicoPrecos
            returnObj.Tipos = New List(Of Classes.TipoZona)

            Dim myValues = DALConn.getLista(Of ServicoZonaPacotePesos)(myDS.Tables(0), String.Empty)
            ' Flat rows fold into Tipo, then Zona, then Pacote, then Pesos. Each level is found by
            ' linear search within its parent and created the first time it appears, so names,
            ' keys, PrecoAdicional and ValorMinimoVolume come from the first row with that key.
            ' For example, rows (T1,Z1,P1,1kg), (T1,Z1,P1,2kg) and (T1,Z2,P1,1kg) give one
            ' TipoZona with zones Z1 and Z2, and P1 under Z1 holds two weights.
            For Each row In myValues
                Dim tipo = (From x In returnObj.Tipos Where x.Tipo = row.Tipo Select x).FirstOrDefault()
                If tipo Is Nothing Then
                    tipo = New TipoZona With {.Tipo = row.Tipo, .Descricao = row.TipoNome}
                    tipo.Zonas = New List(Of ZonaPacotes)
                    returnObj.Tipos.Add(tipo)
                End If
                ' Zones are searched only inside the current tipo, so the same Zona code under two
                ' tipos becomes two separate ZonaPacotes objects. Packages are likewise scoped to
                ' their zone.
                Dim zona = (From x In tipo.Zonas Where x.Zona = row.Zona Select x).FirstOrDefault()
                If zona Is Nothing Then
                    zona = New ZonaPacotes With {.Zona = row.Zona, .Nome = row.ZonaNome}
                    zona.ServicoZona = row.ServicoZona
                    zona.Pacotes = New List(Of PacotePesos)
                    tipo.Zonas.Add(zona)
                End If
                Dim pacote = (From x In zona.Pacotes Where x.Pacote = row.Pacote Select x).FirstOrDefault()
                If pacote Is Nothing Then
                    pacote = New PacotePesos With {.Pacote = row.Pacote, .Nome = row.PacoteNome}
                    pacote.ServicoPacote = row.ServicoPacote
                    pacote.PrecoAdicional = row.PrecoAdicional
                    pacote.ValorMinimoVolume = row.ValorMinimoVolume
                    pacote.Pesos = New List(Of PesoPreco)
                    zona.Pacotes.Add(pacote)
                End If
                ' Every row adds one weight, so duplicate Peso rows produce duplicate entries.
                ' Weights keep the order of the rows.
                pacote.Pesos.Add(New PesoPreco With {.Peso = row.Peso, .Valor = row.Valor})

            Next

            returnObj.CustosAdicionais = DALConn.getLista(Of CustoAdicionalPreco)(myDS.Tables(1), String.Empty)

            ' Only the Valor of the first row is used. An empty table leaves Volumetria as
            ' Nothing, and the same holds for TaxaCombustivel below.
            returnObj.Volumetria = If(myDS.Tables(2).Rows.Count > 0, myDS.Tables(2).Rows(0)("Valor"), Nothing)

            returnObj.TaxaCombustivel = If(myDS.Tables(3).Rows.Count > 0, myDS.Tables(3).Rows(0)("Valor"), Nothing)

            returnObj.TipoVolumesExtras = DALConn.getLista(Of ServicoTipoVolumeExtra)(myDS.Tables(4), String.Empty)

            Return returnObj
        End Using

    End Function

    Public Sub gravarServicoClientePesosECustosAdicionaisPrecos(umRegisto As ClienteServicoPrecos, Operador As String)

        Using cn As New SqlClient.SqlConnection(DALConn.StringCnn)
            cn.Open()
            Using cmd As New SqlClient.SqlCommand("gravarServicoClientePesosECustosAdicionaisPrecos", cn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Precos", TextFormatHelper.SerializeObject(Of ClienteServicoPrecos)(umRegisto))
                cmd.Parameters.AddWithValue("@Operador", Operador)
                cmd.ExecuteNonQuery()
                cn.Close()
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Same as the client version, but saves an EntidadeServicoPrecos tree through its own
    ''' procedure.
    ''' </summary>
    Public Sub gravarServicoEntidadePesosECustosAdicionaisPrecos(umRegisto As EntidadeServicoPrecos, Operador As String)

        Using cn As New SqlClient.SqlConnection(DALConn.StringCnn)
            cn.Open()
            Using cmd As New SqlClient.SqlCommand("gravarServicoEntidadePesosECustosAdicionaisPrecos", cn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Precos", TextFormatHelper.SerializeObject(Of EntidadeServicoPrecos)(umRegisto))
                cmd.Parameters.AddWithValue("@Operador", Operador)
                cmd.ExecuteNonQuery()
                cn.Close()
            End Using
        End Using

    End Sub

    Public Function getEmpresaClienteTabelaPrecos(Cliente As String, Servicos As List(Of String), Tipo As String) As DataSet
        Dim result As DataSet = New DataSet
        Using cn As New SqlClient.SqlConnection(DALConn.StringCnn)
            cn.Open()
            Using da = New SqlClient.SqlDataAdapter("getEmpresaClienteTabelaPrecos", cn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.Parameters.AddWithValue("@Cliente", Cliente)
                da.SelectCommand.Parameters.AddWithValue("@Servicos", TextFormatHelper.SerializeObject(Servicos))
                da.SelectCommand.Parameters.AddWithValue("@Tipo", Tipo)
                da.Fill(result)
            End Using
        End Using
        Return result
    End Function
#End Region

#Region "Adicionar/Alterar Tabelas Preço - Taxas"
    ''' <summary>
    ''' Reads the rows late-bound through Cast(Of Object) and item. Each row becomes a clsSimples
    ''' with Codigo from the Servico column and Nome from the Nome column, and an empty result gives
    ''' an empty list.
    ''' </summary>
    Public Function getServicosTaxas() As List(Of clsSimples)
        Using myDt As New DataTable()
            Using cn As New SqlClient.SqlConnection(DALConn.StringCnn)
                cn.Open()
                Using da As New SqlClient.SqlDataAdapter("getServicosTaxas", cn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.Fill(myDt)
                End Using
            End Using
            If Not myDt Is Nothing Then
                Return (From x In myDt.Rows.Cast(Of Object)() Select New clsSimples With {.Codigo = x.item("Servico"), .Nome = x.item("Nome")}).ToList()
            Else
                Return Nothing
            End If
        End Using

    End Function
#End Region


#Region "Calcular volumetria"
    ''' <summary>
    ''' Returns the raw table from getPaisPrecoCliente for the given client, country, package type,
    ''' weight, three dimensions and number of volumes. The table is empty, not Nothing, when no
    ''' rows come back.
    ''' </summary>
    Public Function ver_Precos(ByVal Cliente As String,
                               ByVal Pais As String,
                               ByVal Tipo_Pacote As String,
                               ByVal Peso As Decimal,
                               ByVal comprimento As Decimal,
                               ByVal largura As Decimal,
                               ByVal altura As Decimal,
                               ByVal Volumes As Integer) As DataTable

        Dim Tabela As DataTable = New DataTable

        Using cn As New SqlClient.SqlConnection(DALConn.StringCnn)
            cn.Open()

            Using da As New SqlClient.SqlDataAdapter("getPaisPrecoCliente", cn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure

                ' Parameters are bound by name, so the order in which they are added does not need
                ' to match the procedure's declaration.
                da.SelectCommand.Parameters.AddWithValue("@Cliente", Cliente)
                da.SelectCommand.Parameters.AddWithValue("@Pacote", Tipo_Pacote)
                da.SelectCommand.Parameters.AddWithValue("@Pais", Pais)
                da.SelectCommand.Parameters.AddWithValue("@Peso", Peso)
                da.SelectCommand.Parameters.AddWithValue("@comprimento", comprimento)
                da.SelectCommand.Parameters.AddWithValue("@largura", largura)
                da.SelectCommand.Parameters.AddWithValue("@altura", altura)
                da.SelectCommand.Parameters.AddWithValue("@Volumes", Volumes)

                da.Fill(Tabela)

            End Using
        End Using

        Return Tabela

    End Function

#End Region

#Region "Taxa de combustivel"

    ''' <summary>
    ''' Returns the volumetric settings from getVolumetriaServico for the given code and service,
    ''' mapped into clsVolumetriaServico.
    ''' </summary>
    Public Function getVolumetriaServico(ByVal Codigo As String, ByVal Servico As String) As List(Of clsVolumetriaServico)
        Using myDt As New DataTable()
            Using cn As New SqlClient.SqlConnection(DALConn.StringCnn)
                cn.Open()
                Using da As New SqlClient.SqlDataAdapter("getVolumetriaServico", cn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Codigo", Codigo)
                    da.SelectCommand.Parameters.AddWithValue("@Servico", Servico)
                    da.Fill(myDt)
                End Using
            End Using
            Return DALConn.getLista(Of clsVolumetriaServico)(myDt, String.Empty)
        End Using

    End Function

    ''' <summary>
    ''' No return type is declared, so the method returns Object. The value is the raw first cell:
    ''' Nothing when there is no row and DBNull.Value when the cell is NULL, so callers have to
    ''' check for both.
    ''' </summary>
    Public Function getVolumetriaPersonalizadaCliente(ByVal Codigo As String, ByVal Servico As String)

        Using cn As New SqlClient.SqlConnection(DALConn.StringCnn)
            cn.Open()
            Using cmd As New SqlClient.SqlCommand("getVolumetriaServicoCliente", cn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Codigo", Codigo)
                cmd.Parameters.AddWithValue("@Servico", Servico)
                ' Returning from inside the Using blocks still disposes the command and the
                ' connection after the value has been read.
                Return cmd.ExecuteScalar()

            End Using
        End Using

    End Function

    ''' <summary>
    ''' Same raw scalar pattern as getVolumetriaPersonalizadaCliente, but looked up by the two
    ''' consignment-note numbers through getVolumetriaServico2.
    ''' </summary>
    Public Function getVolumetriaPersonalizadaClienteCP(ByVal num_carta_porte_ext As String, ByVal cartaporte As String)

        Using cn As New SqlClient.SqlConnection(DALConn.StringCnn)
            cn.Open()
            Using cmd As New SqlClient.SqlCommand("getVolumetriaServico2", cn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@num_carta_porte_ext", num_carta_porte_ext)
                cmd.Parameters.AddWithValue("@cartaporte", cartaporte)
                Return cmd.ExecuteScalar()

            End Using
        End Using

    End Function

    ''' <summary>
    ''' Returns, as an untyped Object, the first cell that getVolumetriaContasUPS gives for a
    ''' service and account, or Nothing or DBNull when there is no value.
    ''' </summary>
    Public Function VolumetriaContasUPS(ByVal Servico As String, ByVal Conta As String)

        Using cn As New SqlClient.SqlConnection(DALConn.StringCnn)
            cn.Open()
            Using cmd As New SqlClient.SqlCommand("getVolumetriaContasUPS", cn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Servico", Servico)
                cmd.Parameters.AddWithValue("@Conta", Conta)
                Return cmd.ExecuteScalar()

            End Using
        End Using

    End Function
    ''' <summary>
    ''' Returns the raw first cell from getVolumetriaServicoCliente for the two consignment-note
    ''' numbers, untyped, with the same Nothing and DBNull cases as the methods above.
    ''' </summary>
    Public Function getVolumetriaServicoCliente(ByVal num_carta_porte_ext As String, ByVal cartaporte As String)

        Using cn As New SqlClient.SqlConnection(DALConn.StringCnn)
            cn.Open()
            Using cmd As New SqlClient.SqlCommand("getVolumetriaServicoCliente", cn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@num_carta_porte_ext", num_carta_porte_ext)
                cmd.Parameters.AddWithValue("@cartaporte", cartaporte)
                Return cmd.ExecuteScalar()

            End Using
        End Using

    End Function

    ''' <summary>
    ''' Returns the raw first cell from getCodigoPostalIC for a postal code and country. It is
    ''' untyped, so callers convert it themselves.
    ''' </summary>
    Public Function CodigoPostalIC(ByVal CodigoPostal As String, ByVal Pais As String)

        Using cn As New SqlClient.SqlConnection(DALConn.StringCnn)
            cn.Open()
            Using cmd As New SqlClient.SqlCommand("getCodigoPostalIC", cn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@CodigoPostal", CodigoPostal)
                cmd.Parameters.AddWithValue("@Pais", Pais)
                Return cmd.ExecuteScalar()

            End Using
        End Using

    End Function

    ''' <summary>
    ''' Returns the first cell of getUPSContaConversao as Object. All eleven arguments are sent by
    ''' name, with the three weights as decimals, and no conversion or default is applied to the
    ''' result.
    ''' </summary>
    Public Function getUPSContaConversao(ByVal PaisOrigem As String, ByVal PaisDestino As String, ByVal Servico As String, ByVal CodigoPostalOrigem As String, ByVal CodigoPostalDestino As String, ByVal TipoPacote As String, ByVal Empresa As String, ByVal PesoMenor As Decimal, ByVal PesoMaior As Decimal, ByVal PesoReal As Decimal, ByVal Conta As String)

        Using cn As New SqlClient.SqlConnection(DALConn.StringCnn)
            cn.Open()
            Using cmd As New SqlClient.SqlCommand("getUPSContaConversao", cn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@PaisOrigem", PaisOrigem)
                cmd.Parameters.AddWithValue("@PaisDestino", PaisDestino)
                cmd.Parameters.AddWithValue("@Servico", Servico)
                cmd.Parameters.AddWithValue("@CodigoPostalOrigem", CodigoPostalOrigem)
                cmd.Parameters.AddWithValue("@CodigoPostalDestino", CodigoPostalDestino)
                cmd.Parameters.AddWithValue("@TipoPacote", TipoPacote)
                cmd.Parameters.AddWithValue("@Empresa", Empresa)
                cmd.Parameters.AddWithValue("@PesoMenor", PesoMenor)
                cmd.Parameters.AddWithValue("@PesoMaior", PesoMaior)
                cmd.Parameters.AddWithValue("@PesoReal", PesoReal)
                cmd.Parameters.AddWithValue("@Conta", Conta)


                Return cmd.ExecuteScalar()


            End Using
        End Using
    End Function

    Public Sub UpdateValorVolumetria(ByVal volumetria As Decimal, ByVal carta_porte As String, ByVal peso As Decimal)
        Using cn As New SqlClient.SqlConnection(DALConn.StringCnn)
            cn.Open()
            Using cmd As New SqlClient.SqlCommand("SetVolumetriaServico", cn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@CartaPorte", carta_porte)
                cmd.Parameters.AddWithValue("@ValorVolumetria", volumetria)
                cmd.Parameters.AddWithValue("@Peso", peso)

                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Sends the series, consignment note and weight by name to setVolumetriaServicoCpPacotes,
    ''' without a transaction and without reading any result.
    ''' </summary>
    Public Sub UpdateValorPesoCPPacotes(ByVal serie As String, ByVal carta_porte As String, ByVal peso As Decimal)
        Using cn As New SqlClient.SqlConnection(DALConn.StringCnn)
            cn.Open()
            Using cmd As New SqlClient.SqlCommand("setVolumetriaServicoCpPacotes", cn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@CartaPorte", carta_porte)
                cmd.Parameters.AddWithValue("@Serie", serie)
                cmd.Parameters.AddWithValue("@Peso", peso)

                cmd.ExecuteNonQuery()

            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Returns the fuel surcharge rows for a given code and service from getTaxaCombustivelServico.
    ''' </summary>
    Public Function getTaxaCombustivelServicoCliente(ByVal Codigo As String, ByVal Servico As String) As List(Of clsTaxaCombustivelServico)
        Using myDt As New DataTable()
            Using cn As New SqlClient.SqlConnection(DALConn.StringCnn)
                cn.Open()
                Using da As New SqlClient.SqlDataAdapter("getTaxaCombustivelServico", cn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Codigo", Codigo)
                    da.SelectCommand.Parameters.AddWithValue("@Servico", Servico)
                    da.Fill(myDt)
                End Using
            End Using
            Return DALConn.getLista(Of clsTaxaCombustivelServico)(myDt, String.Empty)
        End Using
    End Function

    ''' <summary>
    ''' Returns the fuel surcharge rows for a service alone, from getTaxaCombustivelServicoGeral.
    ''' </summary>
    Public Function getTaxaCombustivelServico(ByVal Servico As String) As List(Of clsTaxaCombustivelServico)
        Using myDt As New DataTable()
            Using cn As New SqlClient.SqlConnection(DALConn.StringCnn)
                cn.Open()
                Using da As New SqlClient.SqlDataAdapter("getTaxaCombustivelServicoGeral", cn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Servico", Servico)
                    da.Fill(myDt)
                End Using
            End Using
            Return DALConn.getLista(Of clsTaxaCombustivelServico)(myDt, String.Empty)
        End Using
    End Function

#End Region

#Region "VolumeExtra"
    ''' <summary>
    ''' Unlike the other save methods, sends the record's fields as separate parameters instead of a
    ''' serialized object. Novo is passed exactly as the caller set it, and no key is read back.
    ''' </summary>
    Public Sub GravarServicoTipoVolumeExtra(umRegisto As ServicoTipoVolumeExtra)
        Using cn As New SqlClient.SqlConnection(DALConn.StringCnn)
            cn.Open()
            Using cmd As New SqlClient.SqlCommand("GravarServicoTipoVolumesExtras", cn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Novo", umRegisto.Novo)
                cmd.Parameters.AddWithValue("@Servico", umRegisto.Servico)
                cmd.Parameters.AddWithValue("@TipoVolume", umRegisto.TipoVolume)
                cmd.Parameters.AddWithValue("@TipoVolumeBase", umRegisto.TipoVolumeBase)
                cmd.Parameters.AddWithValue("@Valor", umRegisto.Valor)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Deletes by the pair Servico and TipoVolume only. The record's other fields are not sent.
    ''' </summary>
    Public Sub EliminarServicoTipoVolumeExtra(umRegisto As ServicoTipoVolumeExtra)
        Using cn As New SqlClient.SqlConnection(DALConn.StringCnn)
            cn.Open()
            Using cmd As New SqlClient.SqlCommand("EliminarServicoTipoVolumesExtras", cn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Servico", umRegisto.Servico)
                cmd.Parameters.AddWithValue("@TipoVolume", umRegisto.TipoVolume)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

#End Region

#Region "Etiquetas"

    ''' <summary>
    ''' Returns every row from getServicosEtiqueta, mapped into clsEtiquetaDevolucao.
    ''' </summary>
    Public Function getServicosEtiqueta() As List(Of clsEtiquetaDevolucao)
        Using myDt As New DataTable()
            Using cn As New SqlClient.SqlConnection(DALConn.StringCnn)
                cn.Open()
                Using da As New SqlClient.SqlDataAdapter("getServicosEtiqueta", cn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.Fill(myDt)
                End Using
            End Using
            Return DALConn.getLista(Of clsEtiquetaDevolucao)(myDt, String.Empty)
        End Using
    End Function


#End Region

#Region "Gestao de clientes"
    ''' <summary>
    ''' Sends one additional cost value and a per-kilogram value for a service in a single call to
    ''' AlterarCustoAdicionalValorTodosClientes, with Operador passed alongside and no local
    ''' transaction.
    ''' </summary>
    Public Sub AlterarCustoAdicionalValorTodosClientes(Servico As String, CustoAdicional As String, Valor As Decimal, Operador As String, ValorKg As Decimal)
        Using cn As New SqlClient.SqlConnection(DALConn.StringCnn)
            cn.Open()
            Using cmd As New SqlClient.SqlCommand("AlterarCustoAdicionalValorTodosClientes", cn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Servico", Servico)
                cmd.Parameters.AddWithValue("@CustoAdicional", CustoAdicional)
                cmd.Parameters.AddWithValue("@Valor", Valor)
                cmd.Parameters.AddWithValue("@Operador", Operador)
                cmd.Parameters.AddWithValue("@ValorKg", ValorKg)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Calls CopiarTabelas2 with the list of services serialized into one parameter and each copy
    ''' option sent as its own Boolean. The two percentages are passed unchanged as decimals, so any
    ''' scaling happens in the procedure.
    ''' </summary>
    Public Sub CopiarTabelas(ClienteOrigem As String, ClienteDestino As String, Servicos As List(Of String), EliminarTabelas As Boolean, PercentagemImportacao As Decimal, PercentagemExportacao As Decimal, TiposVolumesExtras As Boolean, CustosAdicionais As Boolean, Pesos As Boolean, PesosAdicionais As Boolean, Desconto As Boolean, Operador As String)
        Using cn As New SqlClient.SqlConnection(DALConn.StringCnn)
            cn.Open()
            Using cmd As New SqlClient.SqlCommand("CopiarTabelas2", cn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@ClienteOrigem", ClienteOrigem)
                cmd.Parameters.AddWithValue("@ClienteDestino", ClienteDestino)
                cmd.Parameters.AddWithValue("@Servicos", TextFormatHelper.SerializeObject(Servicos))   'Serializar objeto
                cmd.Parameters.AddWithValue("@EliminarTabelas", EliminarTabelas)
                cmd.Parameters.AddWithValue("@PercentagemImportacao", PercentagemImportacao)
                cmd.Parameters.AddWithValue("@PercentagemExportacao", PercentagemExportacao)
                cmd.Parameters.AddWithValue("@TiposVolumesExtras", TiposVolumesExtras)
                cmd.Parameters.AddWithValue("@CustosAdicionais", CustosAdicionais)
                cmd.Parameters.AddWithValue("@Pesos", Pesos)
                cmd.Parameters.AddWithValue("@PesosAdicionais", PesosAdicionais)
                cmd.Parameters.AddWithValue("@Desconto", Desconto)
                cmd.Parameters.AddWithValue("@Operador", Operador)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

#End Region


End Class
