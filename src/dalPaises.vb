' Provides data access for countries: stored procedures insert, update, delete and read a single
' country, and SqlDataAdapter queries fill DataTables for the other lookups. Lista and ListaUE
' keep per-instance lists refreshed at most every 30 minutes, so callers should share the object
' returned by GetInstance to benefit from the cache. The write methods turn null or empty Pais and
' Nome into DBNull before calling their procedures. DisponiveisServico and both Estados overloads
' are not cached; they query on every call and hand the filled table to getLista.
Imports System.Data.SqlClient

Imports System.Collections.Generic
Imports System.Data
Imports System.Data.Common

Imports Classes


Public Class dalPaises
    Inherits dalBase
    ''' <summary>
    ''' Cache returned by Lista. The same list instance is cleared and refilled on each refresh, so
    ''' a caller holding an earlier reference sees its contents change.
    ''' </summary>
    Dim ListaPaises As List(Of clsPaises)
    Dim ListaPaisesUE As List(Of clsPaises)

    ''' <summary>
    ''' Time of the last load of ListaPaises. It starts at Date.MinValue, and MinValue plus 30
    ''' minutes is earlier than Now, so the first Lista call always queries.
    ''' </summary>
    Dim DataUpdate As Date
    Dim DataUpdateUE As Date

    Private Shared MinhaInstancia As dalPaises

    ''' <summary>
    ''' Creates the shared instance on first call and returns it afterwards; the cached lists and
    ''' timestamps live in that one object.
    ''' </summary>
    Public Shared Function GetInstance() As dalPaises
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New dalPaises()
        End If

        Return MinhaInstancia

    End Function

    ''' <summary>
    ''' Null or empty Pais and Nome are sent as DBNull, but Regra_Iva is passed unchanged, so an
    ''' empty Regra_Iva reaches Inserir_Pais as an empty string.
    ''' </summary>
    Public Sub Inserir(ByVal umPais As clsPaises)
        Using Cmd As DbCommand = defaultDB.GetStoredProcCommand("Inserir_Pais")

            defaultDB.AddInParameter(Cmd, "Pais", DbType.String, If(String.IsNullOrEmpty(umPais.Pais), DBNull.Value, umPais.Pais))
            defaultDB.AddInParameter(Cmd, "Nome", DbType.String, If(String.IsNullOrEmpty(umPais.Nome), DBNull.Value, umPais.Nome))
            defaultDB.AddInParameter(Cmd, "Factura", DbType.Boolean, umPais.Factura)
            defaultDB.AddInParameter(Cmd, "Guia", DbType.Boolean, umPais.Guia)
            defaultDB.AddInParameter(Cmd, "Regra_Iva", DbType.String, umPais.Regra_Iva)
            defaultDB.AddInParameter(Cmd, "UE", DbType.Boolean, umPais.UE)

            defaultDB.ExecuteNonQuery(Cmd)

        End Using
    End Sub

    Public Sub Eliminar(ByVal Pais As String)

        Using Cmd As DbCommand = defaultDB.GetStoredProcCommand("Eliminar_Pais")

            defaultDB.AddInParameter(Cmd, "Pais", DbType.String, Pais)

            defaultDB.ExecuteNonQuery(Cmd)

        End Using

    End Sub

    ''' <summary>
    ''' Sends the same six parameters as Inserir, with the same null rules; which row changes is
    ''' decided by Alterar_Pais.
    ''' </summary>
    Public Sub Alterar(ByVal umPais As clsPaises)

        Using Cmd As DbCommand = defaultDB.GetStoredProcCommand("Alterar_Pais")

            defaultDB.AddInParameter(Cmd, "Pais", DbType.String, If(String.IsNullOrEmpty(umPais.Pais), DBNull.Value, umPais.Pais))
            defaultDB.AddInParameter(Cmd, "Nome", DbType.String, If(String.IsNullOrEmpty(umPais.Nome), DBNull.Value, umPais.Nome))
            defaultDB.AddInParameter(Cmd, "Factura", DbType.Boolean, umPais.Factura)
            defaultDB.AddInParameter(Cmd, "Guia", DbType.Boolean, umPais.Guia)
            defaultDB.AddInParameter(Cmd, "Regra_Iva", DbType.String, umPais.Regra_Iva)
            defaultDB.AddInParameter(Cmd, "UE", DbType.Boolean, umPais.UE)

            defaultDB.ExecuteNonQuery(Cmd)

        End Using

    End Sub

    Public Function Lista() As List(Of clsPaises)

        If (ListaPaises Is Nothing) Then
            ListaPaises = New List(Of clsPaises)()
        End If

        ' Example: a load at 10:00 means a call at 10:29 returns the cached list, while a call at
        ' 10:31 queries again.
        If (DataUpdate.AddMinutes(30) < Now) Then
            ' Clearing happens before the query, so if Open or Fill throws, the shared list stays
            ' empty and DataUpdate keeps its old value, which makes the next call retry.
            ListaPaises.Clear()
            Using dt As DataTable = New DataTable()
                Using conn = New SqlConnection(StringCnn)
                    conn.Open()

                    Using cmd = New SqlDataAdapter("ver_paises", conn)
                        Dim resultado = cmd.Fill(dt)

                    End Using
                End Using

                If (Not dt Is Nothing) Then
                    ' The timestamp moves only after Fill has returned, which starts a new 30
                    ' minute window.
                    DataUpdate = Now

                    For Each row As DataRow In dt.Rows

                        ' A DBNull UE becomes False, while the other DBNull columns become
                        ' Nothing.
                        Dim newPais = New clsPaises() With
                            {
                        .Pais = If(row("Pais") Is DBNull.Value, Nothing, row("Pais")),
                        .Nome = If(row("Nome") Is DBNull.Value, Nothing, row("Nome")),
                        .Factura = If(row("Factura") Is DBNull.Value, Nothing, row("Factura")),
                        .Guia = If(row("Guia") Is DBNull.Value, Nothing, row("Guia")),
                        .Regra_Iva = If(row("Regra_Iva") Is DBNull.Value, Nothing, row("Regra_Iva")),
                        .UE = If(row("UE") Is DBNull.Value, False, row("UE"))
                        }

                        ListaPaises.Add(newPais)

                    Next

                End If

            End Using

        End If

        Return ListaPaises

    End Function

    ''' <summary>
    ''' Same pattern as Lista, but with its own list and timestamp filled from getPaisesUE, so the
    ''' two caches expire independently.
    ''' </summary>
    Public Function ListaUE() As List(Of clsPaises)

        If (ListaPaisesUE Is Nothing) Then
            ListaPaisesUE = New List(Of clsPaises)()
        End If

        If (DataUpdateUE.AddMinutes(30) < Now) Then
            ListaPaisesUE.Clear()
            Using dt As DataTable = New DataTable()
                Using conn = New SqlConnection(StringCnn)
                    conn.Open()

                    Using cmd = New SqlDataAdapter("getPaisesUE", conn)
                        Dim resultado = cmd.Fill(dt)

                    End Using
                End Using

                If (Not dt Is Nothing) Then
                    DataUpdateUE = Now

                    For Each row As DataRow In dt.Rows

                        Dim newPais = New clsPaises() With
                            {
                        .Pais = If(row("Pais") Is DBNull.Value, Nothing, row("Pais")),
                        .Nome = If(row("Nome") Is DBNull.Value, Nothing, row("Nome")),
                        .Factura = If(row("Factura") Is DBNull.Value, Nothing, row("Factura")),
                        .Guia = If(row("Guia") Is DBNull.Value, Nothing, row("Guia")),
                        .Regra_Iva = If(row("Regra_Iva") Is DBNull.Value, Nothing, row("Regra_Iva")),
                        .UE = If(row("UE") Is DBNull.Value, False, row("UE"))
                        }

                        ListaPaisesUE.Add(newPais)

                    Next

                End If

            End Using

        End If

        Return ListaPaisesUE

    End Function

    ''' <summary>
    ''' Reads only the first row. It returns Nothing when ver_Pais yields no row, so callers must
    ''' check before using the result.
    ''' </summary>
    Public Function Ficha(ByVal Pais As String) As clsPaises

        Dim umPais As clsPaises = Nothing

        Using Cmd As DbCommand = defaultDB.GetStoredProcCommand("ver_Pais")

            defaultDB.AddInParameter(Cmd, "Pais", DbType.String, Pais)

            Using DbReader As IDataReader = defaultDB.ExecuteReader(Cmd)

                If (Not DbReader Is Nothing) Then
                    If (DbReader.Read()) Then
                        umPais = New clsPaises()
                        umPais.Pais = IIf(DbReader("Pais") Is DBNull.Value, Nothing, DbReader("Pais"))
                        umPais.Nome = IIf(DbReader("Nome") Is DBNull.Value, Nothing, DbReader("Nome"))
                        umPais.Factura = IIf(DbReader("Factura") Is DBNull.Value, Nothing, DbReader("Factura"))
                        umPais.Guia = IIf(DbReader("Guia") Is DBNull.Value, Nothing, DbReader("Guia"))
                        umPais.Regra_Iva = IIf(DbReader("Regra_Iva") Is DBNull.Value, Nothing, DbReader("Regra_Iva"))
                        umPais.UE = IIf(DbReader("UE") Is DBNull.Value, Nothing, DbReader("UE"))
                    End If
                End If

            End Using

        End Using

        Return umPais

    End Function

    ''' <summary>
    ''' Null or empty Pais is sent as DBNull. The result is the first table returned by
    ''' ver_pais_servicos, or Nothing when the DataSet has no tables.
    ''' </summary>
    Public Function Servicos(ByVal Pais As String) As DataTable

        Dim Resultado As DataTable = Nothing

        Using Cmd As DbCommand = defaultDB.GetStoredProcCommand("ver_pais_servicos")

            defaultDB.AddInParameter(Cmd, "Pais", DbType.String, If(String.IsNullOrEmpty(Pais), DBNull.Value, Pais))

            Using DbData As DataSet = defaultDB.ExecuteDataSet(Cmd)

                If (Not DbData Is Nothing) Then
                    If (DbData.Tables.Count > 0) Then
                        Resultado = DbData.Tables(0)
                    End If
                End If

            End Using

        End Using

        Return Resultado

    End Function

    ''' <summary>
    ''' Opens its own connection on every call with no caching, and passes Servico and Tipo to the
    ''' procedure unchanged.
    ''' </summary>
    Public Function DisponiveisServico(ByVal Servico As String, ByVal Tipo As String) As List(Of clsPaises)
        Using dt As DataTable = New DataTable()
            Using conn = New SqlConnection(StringCnn)
                conn.Open()

                Using cmd = New SqlDataAdapter("getPaisServicoDisponiveis", conn)
                    ' Marks the command as a stored procedure so that the @Servico and @Tipo
                    ' parameters bind by name.
                    cmd.SelectCommand.CommandType = CommandType.StoredProcedure
                    cmd.SelectCommand.Parameters.AddWithValue("@Servico", Servico)
                    cmd.SelectCommand.Parameters.AddWithValue("@Tipo", Tipo)
                    Dim resultado = cmd.Fill(dt)
                End Using

            End Using
            ' The return sits inside Using dt, so the table is disposed once getLista has built
            ' the list.
            Return getLista(Of clsPaises)(dt, "")

        End Using
    End Function

    ''' <summary>
    ''' Countries' states filtered by one Pais through getPaisEstados; the parameterless overload
    ''' below calls getPaisesEstados without a filter.
    ''' </summary>
    Public Function Estados(ByVal Pais As String) As List(Of PaisEstado)
        Using dt As DataTable = New DataTable()
            Using conn = New SqlConnection(StringCnn)
                conn.Open()

                Using cmd = New SqlDataAdapter("getPaisEstados", conn)
                    cmd.SelectCommand.CommandType = CommandType.StoredProcedure
                    cmd.SelectCommand.Parameters.AddWithValue("@Pais", Pais)
                    Dim resultado = cmd.Fill(dt)
                End Using

            End Using
            Return getLista(Of PaisEstado)(dt, "")

        End Using
    End Function

    Public Function Estados() As List(Of PaisEstado)
        Using dt As DataTable = New DataTable()
            Using conn = New SqlConnection(StringCnn)
                conn.Open()

                Using cmd = New SqlDataAdapter("getPaisesEstados", conn)
                    cmd.SelectCommand.CommandType = CommandType.StoredProcedure
                    Dim resultado = cmd.Fill(dt)
                End Using

            End Using
            Return getLista(Of PaisEstado)(dt, "")

        End Using
    End Function

End Class
