' Reads and writes branch records through SQL Server stored procedures, opening one short-lived
' connection per call. Callers get the shared instance from GetInstance, then use Inserir, Alterar
' or Eliminar to change rows, Lista to read every row, or Ficha to read one row by key. The
' connection string, null conversion and row-to-object mapping all come from shared members of
' DALConn.
Imports System.Data.SqlClient

Public Class Filiais

    Private Shared MinhaInstancia As Filiais

    ''' <summary>
    ''' Creates the single instance on the first call and returns that same object on every later
    ''' call.
    ''' </summary>
    Public Shared Function GetInstance() As Filiais

        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New Filiais
        End If
        Return MinhaInstancia
    End Function


    ''' <summary>
    ''' Both fields pass through NullValueDB before binding. The procedure's result is discarded,
    ''' and registo is not modified even though it is passed ByRef.
    ''' </summary>
    Public Sub Inserir(ByRef registo As Classes.Filial)
        Using conn As New SqlClient.SqlConnection(DALConn.StringCnn)
            conn.Open()
            Using cmd As New SqlCommand("InserirFilial", conn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Filial", DALConn.NullValueDB(registo.Filial))
                cmd.Parameters.AddWithValue("@Nome", DALConn.NullValueDB(registo.Nome))
                cmd.ExecuteNonQuery()
                conn.Close()
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Binds the key as given, without the NullValueDB conversion that Inserir and Alterar use, and
    ''' runs EliminarFilial on its own freshly opened connection.
    ''' </summary>
    Public Sub Eliminar(ByVal Filial As String, Optional ByRef conn As SqlConnection = Nothing, Optional ByRef trans As SqlTransaction = Nothing)
        Using conn2 As New SqlClient.SqlConnection(DALConn.StringCnn)
            conn2.Open()
            Using cmd As New SqlCommand("EliminarFilial", conn2)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Filial", Filial)
                cmd.ExecuteNonQuery()
                conn2.Close()
            End Using
        End Using
    End Sub


    ''' <summary>
    ''' Binds the same two converted fields as Inserir but runs AlterarFilial, so a field added to
    ''' one method likely belongs in the other.
    ''' </summary>
    Public Sub Alterar(ByRef registo As Classes.Filial)
        Using conn As New SqlClient.SqlConnection(DALConn.StringCnn)
            conn.Open()
            Using cmd As New SqlCommand("AlterarFilial", conn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Filial", DALConn.NullValueDB(registo.Filial))
                cmd.Parameters.AddWithValue("@Nome", DALConn.NullValueDB(registo.Nome))
                cmd.ExecuteNonQuery()
                conn.Close()
            End Using
        End Using
    End Sub


    Public Function Lista() As List(Of Classes.Filial)
        Dim res As New List(Of Classes.Filial)
        Using tbl As New DataTable()
            Using conn As New SqlClient.SqlConnection(DALConn.StringCnn)
                conn.Open()
                Using da As New SqlDataAdapter("getFiliais", conn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    ' Fill copies every returned row into tbl, so the mapping below works on the
                    ' in-memory table after the connection is gone.
                    da.Fill(tbl)
                    conn.Close()
                End Using
            End Using
            If tbl IsNot Nothing Then
                ' getLista turns each row into a Filial using an empty prefix. res is a new empty
                ' list only until this call replaces it.
                res = DALConn.getLista(Of Classes.Filial)(tbl, "")
            End If
        End Using
        Return res
    End Function

    Public Function Ficha(ByVal Filial As String) As Classes.Filial
        Dim res As Classes.Filial = Nothing
        Using tbl As New DataTable
            Using conn As New SqlClient.SqlConnection(DALConn.StringCnn)
                conn.Open()
                Using da As New SqlDataAdapter("getFilial", conn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Filial", Filial)
                    da.Fill(tbl)
                    conn.Close()
                End Using
            End Using
            ' When no row matches, res stays Nothing, so callers must test for Nothing.
            If tbl IsNot Nothing AndAlso tbl.Rows.Count > 0 Then
                res = DALConn.ToType(Of Classes.Filial)(tbl.Rows(0), "")
                ' Row 0 is mapped twice more, passing the prefixes Morada and Centro to ToType, to
                ' fill the two clsMorada members.
                res.Morada = DALConn.ToType(Of Classes.clsMorada)((tbl.Rows(0)), "Morada")
                res.Centro = DALConn.ToType(Of Classes.clsMorada)((tbl.Rows(0)), "Centro")
            End If
        End Using
        Return res
    End Function


End Class
