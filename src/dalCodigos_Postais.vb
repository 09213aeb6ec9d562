' Reads and writes postal code records through stored procedures, each data method making its own
' call and keeping nothing between calls. The single-record methods send country, postal code and
' locality as three string parameters through defaultDB, turning an empty or missing string into a
' database null. They build clsCodigos_Postais objects back from reader columns, mapping database
' nulls to Nothing. The internal postal code and locality lists bypass defaultDB: they open a
' SqlConnection from DALConn.StringCnn, fill a DataTable from a procedure and hand it to getLista
' for mapping. The only state shared between calls is the cached instance returned by GetInstance.
Imports VistaDB.DDA
Imports System.Data.Common
Imports Classes
Imports System.Data.SqlClient
Imports Transportes.Global.Common.TextFormat


Public Class dalCodigos_Postais
    Inherits dalBase

    ''' <summary>
    ''' Cached instance handed out by GetInstance; it is created on the first call and then reused,
    ''' while New stays public so callers can still build separate instances.
    ''' </summary>
    Private Shared MinhaInstancia As dalCodigos_Postais

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Returns the cached instance, creating it only when none exists yet, so every later call gets
    ''' the same object.
    ''' </summary>
    Public Shared Function GetInstance() As dalCodigos_Postais
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New dalCodigos_Postais()
        End If
        Return MinhaInstancia
    End Function

    ''' <summary>
    ''' Runs Inserir_Codigo_Postal with the three fields of the given object; an empty string and
    ''' Nothing are both sent as a database null, so the two are stored the same way.
    ''' </summary>
    Public Sub Inserir(ByVal umCodigo_Postal As clsCodigos_Postais)
        Using vCommand As DbCommand = defaultDB.GetStoredProcCommand("Inserir_Codigo_Postal")
            defaultDB.AddInParameter(vCommand, "Pais", DbType.String, If(String.IsNullOrEmpty(umCodigo_Postal.Pais), DBNull.Value, umCodigo_Postal.Pais))
            defaultDB.AddInParameter(vCommand, "Codigo_Postal", DbType.String, If(String.IsNullOrEmpty(umCodigo_Postal.Codigo_Postal), DBNull.Value, umCodigo_Postal.Codigo_Postal))
            defaultDB.AddInParameter(vCommand, "Localidade", DbType.String, If(String.IsNullOrEmpty(umCodigo_Postal.Localidade), DBNull.Value, umCodigo_Postal.Localidade))

            defaultDB.ExecuteNonQuery(vCommand)

        End Using
    End Sub

    ''' <summary>
    ''' Deletes through Eliminar_Codigo_Postal using the three values as parameters, with the same
    ''' mapping of empty or Nothing arguments to database null as Inserir.
    ''' </summary>
    Public Sub Eliminar(ByVal Pais As String, ByVal Codigo_Postal As String, ByVal Localidade As String)
        Using vCommand As DbCommand = defaultDB.GetStoredProcCommand("Eliminar_Codigo_Postal")
            defaultDB.AddInParameter(vCommand, "Pais", DbType.String, If(String.IsNullOrEmpty(Pais), DBNull.Value, Pais))
            defaultDB.AddInParameter(vCommand, "Codigo_Postal", DbType.String, If(String.IsNullOrEmpty(Codigo_Postal), DBNull.Value, Codigo_Postal))
            defaultDB.AddInParameter(vCommand, "Localidade", DbType.String, If(String.IsNullOrEmpty(Localidade), DBNull.Value, Localidade))

            defaultDB.ExecuteNonQuery(vCommand)
        End Using
    End Sub

    ''' <summary>
    ''' Uses the same parameter names and null mapping as Inserir, so one clsCodigos_Postais object
    ''' can be passed to either call.
    ''' </summary>
    Public Sub Alterar(ByVal umCodigo_Postal As clsCodigos_Postais)
        Using vCommand As DbCommand = defaultDB.GetStoredProcCommand("Alterar_Codigo_Postal")
            defaultDB.AddInParameter(vCommand, "Pais", DbType.String, If(String.IsNullOrEmpty(umCodigo_Postal.Pais), DBNull.Value, umCodigo_Postal.Pais))
            defaultDB.AddInParameter(vCommand, "Codigo_Postal", DbType.String, If(String.IsNullOrEmpty(umCodigo_Postal.Codigo_Postal), DBNull.Value, umCodigo_Postal.Codigo_Postal))
            defaultDB.AddInParameter(vCommand, "Localidade", DbType.String, If(String.IsNullOrEmpty(umCodigo_Postal.Localidade), DBNull.Value, umCodigo_Postal.Localidade))

            defaultDB.ExecuteNonQuery(vCommand)
        End Using

    End Sub


    ''' <summary>
    ''' Reads every row of ver_Codigos_Postais into a new list; an empty result gives an empty list,
    ''' not Nothing.
    ''' </summary>
    Public Function Lista() As List(Of clsCodigos_Postais)
        Dim ListaCodigos_Postais As New List(Of clsCodigos_Postais)()
        Using vdr As IDataReader = defaultDB.ExecuteReader("ver_Codigos_Postais")
            If vdr IsNot Nothing Then
                Dim umCodigo_Postal As clsCodigos_Postais = New clsCodigos_Postais
                Do While vdr.Read()
                    ' IIf evaluates both branches, so each column is read twice; a DBNull cell
                    ' gives Nothing and any other value is assigned as returned.
                    umCodigo_Postal.Pais = IIf(vdr("Pais") Is DBNull.Value, Nothing, vdr("Pais"))
                    umCodigo_Postal.Codigo_Postal = IIf(vdr("Codigo_Postal") Is DBNull.Value, Nothing, vdr("Codigo_Postal"))
                    umCodigo_Postal.Localidade = IIf(vdr("Localidade") Is DBNull.Value, Nothing, vdr("Localidade"))
                    ListaCodigos_Postais.Add(umCodigo_Postal)
                    ' A fresh object is created after each Add; without it every list entry would
                    ' be the same instance, holding only the last row's values.
                    umCodigo_Postal = New clsCodigos_Postais
                Loop
            End If
        End Using
        Return ListaCodigos_Postais
    End Function


    'Pode retorna Nothing se não houver dados...
    Public Function Ver_Codigos_Postais(ByVal Pais As String, ByVal Codigo_Postal As String) As DataTable
        Dim TabCodigos_Postais As DataTable
        TabCodigos_Postais = Nothing
        ' The two values are passed in this order with no names, so their order is what ties them
        ' to the procedure's parameters.
        Using ds As DataSet = defaultDB.ExecuteDataSet("Pesquisa_codigos_postais", Pais, Codigo_Postal)
            If Not ds Is Nothing AndAlso ds.Tables.Count > 0 Then
                ' Only the first result table is kept; any further tables returned by the
                ' procedure are dropped.
                TabCodigos_Postais = ds.Tables(0)
            End If
        End Using
        Return TabCodigos_Postais
    End Function


    ''' <summary>
    ''' Looks up one record with the same empty-to-null mapping as Inserir; only the first row read
    ''' is used, and Nothing comes back when the reader is missing or has no row.
    ''' </summary>
    Public Function Ficha(ByVal Pais As String, ByVal Codigo_Postal As String, ByVal Localidade As String) As clsCodigos_Postais
        Dim umCodigo_Postal As clsCodigos_Postais = Nothing
        Using vCommand As DbCommand = defaultDB.GetStoredProcCommand("ver_Codigo_Postal")
            defaultDB.AddInParameter(vCommand, "Pais", DbType.String, If(String.IsNullOrEmpty(Pais), DBNull.Value, Pais))
            defaultDB.AddInParameter(vCommand, "Codigo_Postal", DbType.String, If(String.IsNullOrEmpty(Codigo_Postal), DBNull.Value, Codigo_Postal))
            defaultDB.AddInParameter(vCommand, "Localidade", DbType.String, If(String.IsNullOrEmpty(Localidade), DBNull.Value, Localidade))
            Using vdr As IDataReader = defaultDB.ExecuteReader(vCommand)
                If Not vdr Is Nothing AndAlso vdr.Read() Then
                    umCodigo_Postal = New clsCodigos_Postais
                    umCodigo_Postal.Pais = IIf(vdr("Pais") Is DBNull.Value, Nothing, vdr("Pais"))
                    umCodigo_Postal.Codigo_Postal = IIf(vdr("Codigo_Postal") Is DBNull.Value, Nothing, vdr("Codigo_Postal"))
                    umCodigo_Postal.Localidade = IIf(vdr("Localidade") Is DBNull.Value, Nothing, vdr("Localidade"))


                End If
            End Using
        End Using
        Return umCodigo_Postal
    End Function


    Public Sub GravarInternos(ByVal CodigosPostais As List(Of CodigoPostalInterno))
        Using con As New SqlConnection(DALConn.StringCnn)
            con.Open()
            Using tran As SqlTransaction = con.BeginTransaction()
                Using cmd As New SqlCommand("gravarCodigosPostaisInternos", con, tran)
                    ' Allows up to 60 seconds for the procedure instead of the command's default.
                    cmd.CommandTimeout = 60
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@CodigosPostaisInternos", TextFormatHelper.SerializeObject(CodigosPostais))
                    cmd.ExecuteNonQuery()
                End Using
                ' Commit is reached only if ExecuteNonQuery returned without throwing; on an
                ' exception the transaction is disposed uncommitted, which rolls it back.
                tran.Commit()
            End Using
        End Using
    End Sub


    ''' <summary>
    ''' Fills a DataTable from getCodigosPostaisInternos and maps its rows to CodigoPostalInterno
    ''' objects through getLista; the connection is closed when its Using ends, before the mapping
    ''' runs.
    ''' </summary>
    Public Function ListaInternos() As List(Of CodigoPostalInterno)
        Using dt As New DataTable
            Using con As New SqlConnection(DALConn.StringCnn)
                con.Open()
                Using da As New SqlDataAdapter("getCodigosPostaisInternos", con)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.Fill(dt)
                End Using
            End Using
            If dt IsNot Nothing Then
                Return getLista(Of CodigoPostalInterno)(dt, "")
            End If
        End Using
        Return Nothing
    End Function


    ''' <summary>
    ''' Same pattern as ListaInternos, reading getCodigosPostaisInternosSemRotaES instead.
    ''' </summary>
    Public Function ListaInternosSemRotaES() As List(Of CodigoPostalInterno)
        Using dt As New DataTable
            Using con As New SqlConnection(DALConn.StringCnn)
                con.Open()
                Using da As New SqlDataAdapter("getCodigosPostaisInternosSemRotaES", con)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.Fill(dt)
                End Using
            End Using
            If dt IsNot Nothing Then
                Return getLista(Of CodigoPostalInterno)(dt, "")
            End If
        End Using
        Return Nothing
    End Function


    ''' <summary>
    ''' Same pattern as ListaInternos, reading getCodigosPostaisInternosES instead.
    ''' </summary>
    Public Function ListaInternosRotaES() As List(Of CodigoPostalInterno)
        Using dt As New DataTable
            Using con As New SqlConnection(DALConn.StringCnn)
                con.Open()
                Using da As New SqlDataAdapter("getCodigosPostaisInternosES", con)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.Fill(dt)
                End Using
            End Using
            If dt IsNot Nothing Then
                Return getLista(Of CodigoPostalInterno)(dt, "")
            End If
        End Using
        Return Nothing
    End Function

    ''' <summary>
    ''' Same pattern as ListaInternos, reading getCodigosPostaisGeralSede instead.
    ''' </summary>
    Public Function ListaInternosGeralSede() As List(Of CodigoPostalInterno)
        Using dt As New DataTable
            Using con As New SqlConnection(DALConn.StringCnn)
                con.Open()
                Using da As New SqlDataAdapter("getCodigosPostaisGeralSede", con)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.Fill(dt)
                End Using
            End Using
            If dt IsNot Nothing Then
                Return getLista(Of CodigoPostalInterno)(dt, "")
            End If
        End Using
        Return Nothing
    End Function


    ''' <summary>
    ''' Same pattern as ListaInternos, reading getCodigosPostaisInternosTodos instead.
    ''' </summary>
    Public Function ListaInternosTodos() As List(Of CodigoPostalInterno)
        Using dt As New DataTable
            Using con As New SqlConnection(DALConn.StringCnn)
                con.Open()
                Using da As New SqlDataAdapter("getCodigosPostaisInternosTodos", con)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.Fill(dt)
                End Using
            End Using
            If dt IsNot Nothing Then
                Return getLista(Of CodigoPostalInterno)(dt, "")
            End If
        End Using
        Return Nothing
    End Function

    Public Function ListaLocalidade(ByVal Pais As String, ByVal CodigoPostal As String) As List(Of Localidade)
        Using dt As New DataTable
            Using con As New SqlConnection(DALConn.StringCnn)
                con.Open()
                Using da As New SqlDataAdapter("getPaisCodigoPostalLocalidades", con)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Pais", NullValueDB(Pais))
                    da.SelectCommand.Parameters.AddWithValue("@Codigo_Postal", NullValueDB(CodigoPostal))
                    da.Fill(dt)
                End Using
            End Using
            If dt IsNot Nothing Then
                Return getLista(Of Localidade)(dt, "")
            End If
        End Using
        Return Nothing
    End Function

End Class
