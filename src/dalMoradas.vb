' Reads and writes address records (clsMorada) in SQL Server through stored procedures, with one
' shared instance handed out by GetInstance. Inserir, Gravar and Alterar run their command on the
' connection and transaction the caller passes in, so they can join a larger unit of work.
' Eliminar and the three read methods open and close their own connection from DALConn.StringCnn
' and do not use conn or trans. The read methods fill a DataTable and turn its rows into objects
' through the DALConn helpers.
Imports System.Data.SqlClient
Imports Classes

Public Class dalMoradas
    Inherits dalBase

    ''' <summary>
    ''' Holds the single cached instance; it stays Nothing until the first GetInstance call, and
    ''' every later call returns that same object.
    ''' </summary>
    Private Shared MinhaInstancia As dalMoradas

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Creates the instance only on the first call. The constructor is still public, so code
    ''' elsewhere can make separate instances that this cache does not track.
    ''' </summary>
    Public Shared Function GetInstance() As dalMoradas
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New dalMoradas
        End If
        Return MinhaInstancia
    End Function


    ''' <summary>
    ''' Runs the command on the caller's conn, which must already be open, and on trans if one is
    ''' given. If conn is Nothing, ExecuteNonQuery fails because the command has no connection.
    ''' </summary>
    Public Sub Inserir(ByVal umMorada As clsMorada, Optional ByRef conn As SqlConnection = Nothing, Optional ByRef trans As SqlTransaction = Nothing)
        Using cmd As New SqlCommand("Inserir_Morada", conn, trans)
            cmd.CommandType = CommandType.StoredProcedure

            ' If the object has no key, a new Guid is sent to the procedure. That Guid is not
            ' written back into umMorada.Morada, so the caller cannot learn which key was used.
            cmd.Parameters.AddWithValue("@Morada", If(umMorada.Morada Is Nothing, New Guid?(Guid.NewGuid()), umMorada.Morada))
            ' An empty or Nothing string is sent as DBNull, so the column receives NULL rather
            ' than an empty string. For example, Nome = "" and Nome = Nothing both store NULL. IIf
            ' evaluates both branches, which is harmless here because neither branch has side
            ' effects.
            cmd.Parameters.AddWithValue("@Nome", IIf(String.IsNullOrEmpty(umMorada.Nome), DBNull.Value, umMorada.Nome))
            cmd.Parameters.AddWithValue("@Contacto", IIf(String.IsNullOrEmpty(umMorada.Contacto), DBNull.Value, umMorada.Contacto))
            cmd.Parameters.AddWithValue("@Telefone", IIf(String.IsNullOrEmpty(umMorada.Telefone), DBNull.Value, umMorada.Telefone))
            cmd.Parameters.AddWithValue("@Telemovel", IIf(String.IsNullOrEmpty(umMorada.Telemovel), DBNull.Value, umMorada.Telemovel))
            cmd.Parameters.AddWithValue("@Morada1", IIf(String.IsNullOrEmpty(umMorada.Morada1), DBNull.Value, umMorada.Morada1))
            cmd.Parameters.AddWithValue("@Morada2", IIf(String.IsNullOrEmpty(umMorada.Morada2), DBNull.Value, umMorada.Morada2))
            cmd.Parameters.AddWithValue("@CodigoPostal", IIf(String.IsNullOrEmpty(umMorada.CodigoPostal), DBNull.Value, umMorada.CodigoPostal))
            cmd.Parameters.AddWithValue("@Cidade", IIf(String.IsNullOrEmpty(umMorada.Cidade), DBNull.Value, umMorada.Cidade))
            cmd.Parameters.AddWithValue("@Pais", IIf(String.IsNullOrEmpty(umMorada.Pais), DBNull.Value, umMorada.Pais))
            cmd.Parameters.AddWithValue("@Estado", IIf(String.IsNullOrEmpty(umMorada.Estado), DBNull.Value, umMorada.Estado))
            cmd.Parameters.AddWithValue("@Email", IIf(String.IsNullOrEmpty(umMorada.Email), DBNull.Value, umMorada.Email))
            cmd.ExecuteNonQuery()
        End Using
    End Sub
    ''' <summary>
    ''' Sends the same parameters as Inserir, including a new Guid when there is no key, but calls
    ''' the GravarMorada procedure instead. It has the same need for an open conn.
    ''' </summary>
    Public Sub Gravar(ByVal umMorada As clsMorada, Optional ByRef conn As SqlConnection = Nothing, Optional ByRef trans As SqlTransaction = Nothing)
        Using cmd As New SqlCommand("GravarMorada", conn, trans)
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.AddWithValue("@Morada", If(umMorada.Morada Is Nothing, New Guid?(Guid.NewGuid()), umMorada.Morada))
            cmd.Parameters.AddWithValue("@Nome", IIf(String.IsNullOrEmpty(umMorada.Nome), DBNull.Value, umMorada.Nome))
            cmd.Parameters.AddWithValue("@Contacto", IIf(String.IsNullOrEmpty(umMorada.Contacto), DBNull.Value, umMorada.Contacto))
            cmd.Parameters.AddWithValue("@Telefone", IIf(String.IsNullOrEmpty(umMorada.Telefone), DBNull.Value, umMorada.Telefone))
            cmd.Parameters.AddWithValue("@Telemovel", IIf(String.IsNullOrEmpty(umMorada.Telemovel), DBNull.Value, umMorada.Telemovel))
            cmd.Parameters.AddWithValue("@Morada1", IIf(String.IsNullOrEmpty(umMorada.Morada1), DBNull.Value, umMorada.Morada1))
            cmd.Parameters.AddWithValue("@Morada2", IIf(String.IsNullOrEmpty(umMorada.Morada2), DBNull.Value, umMorada.Morada2))
            cmd.Parameters.AddWithValue("@CodigoPostal", IIf(String.IsNullOrEmpty(umMorada.CodigoPostal), DBNull.Value, umMorada.CodigoPostal))
            cmd.Parameters.AddWithValue("@Cidade", IIf(String.IsNullOrEmpty(umMorada.Cidade), DBNull.Value, umMorada.Cidade))
            cmd.Parameters.AddWithValue("@Pais", IIf(String.IsNullOrEmpty(umMorada.Pais), DBNull.Value, umMorada.Pais))
            cmd.Parameters.AddWithValue("@Estado", IIf(String.IsNullOrEmpty(umMorada.Estado), DBNull.Value, umMorada.Estado))
            cmd.Parameters.AddWithValue("@Email", IIf(String.IsNullOrEmpty(umMorada.Email), DBNull.Value, umMorada.Email))
            cmd.ExecuteNonQuery()
        End Using
    End Sub
    ''' <summary>
    ''' The deletion runs on a fresh connection of its own, so it is not part of any transaction the
    ''' caller holds in trans. It also commits independently of that transaction.
    ''' </summary>
    Public Sub Eliminar(ByVal Morada As Guid, Optional ByRef conn As SqlConnection = Nothing, Optional ByRef trans As SqlTransaction = Nothing)
        Using cn As New SqlConnection(DALConn.StringCnn)
            cn.Open()
            Using cmd = New SqlCommand("Eliminar_Morada", cn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Morada", Morada)
                cmd.ExecuteNonQuery()
                ' Closing here is redundant but has no effect, because disposing cn at End Using
                ' closes it anyway.
                cn.Close()
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Unlike Inserir and Gravar, the key is passed as it stands and no Guid is generated. The
    ''' object must therefore already carry the Morada of the row to change. The text fields follow
    ''' the same empty-to-NULL rule as Inserir.
    ''' </summary>
    Public Sub Alterar(ByVal umMorada As clsMorada, Optional ByRef conn As SqlConnection = Nothing, Optional ByRef trans As SqlTransaction = Nothing)
        Using cmd As New SqlCommand("Alterar_Morada", conn, trans)
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.AddWithValue("@Morada", umMorada.Morada)
            cmd.Parameters.AddWithValue("@Nome", IIf(String.IsNullOrEmpty(umMorada.Nome), DBNull.Value, umMorada.Nome))
            cmd.Parameters.AddWithValue("@Contacto", IIf(String.IsNullOrEmpty(umMorada.Contacto), DBNull.Value, umMorada.Contacto))
            cmd.Parameters.AddWithValue("@Telefone", IIf(String.IsNullOrEmpty(umMorada.Telefone), DBNull.Value, umMorada.Telefone))
            cmd.Parameters.AddWithValue("@Telemovel", IIf(String.IsNullOrEmpty(umMorada.Telemovel), DBNull.Value, umMorada.Telemovel))
            cmd.Parameters.AddWithValue("@Morada1", IIf(String.IsNullOrEmpty(umMorada.Morada1), DBNull.Value, umMorada.Morada1))
            cmd.Parameters.AddWithValue("@Morada2", IIf(String.IsNullOrEmpty(umMorada.Morada2), DBNull.Value, umMorada.Morada2))
            cmd.Parameters.AddWithValue("@CodigoPostal", IIf(String.IsNullOrEmpty(umMorada.CodigoPostal), DBNull.Value, umMorada.CodigoPostal))
            cmd.Parameters.AddWithValue("@Cidade", IIf(String.IsNullOrEmpty(umMorada.Cidade), DBNull.Value, umMorada.Cidade))
            cmd.Parameters.AddWithValue("@Pais", IIf(String.IsNullOrEmpty(umMorada.Pais), DBNull.Value, umMorada.Pais))
            cmd.Parameters.AddWithValue("@Estado", IIf(String.IsNullOrEmpty(umMorada.Estado), DBNull.Value, umMorada.Estado))
            cmd.Parameters.AddWithValue("@Email", IIf(String.IsNullOrEmpty(umMorada.Email), DBNull.Value, umMorada.Email))
            cmd.ExecuteNonQuery()
        End Using
    End Sub
    ''' <summary>
    ''' Returns every row that ver_Moradas produces, one clsMorada per row and in the order the rows
    ''' come back. If there are no rows, the result is an empty list, never Nothing.
    ''' </summary>
    Public Function Lista(Optional ByRef conn As SqlConnection = Nothing, Optional ByRef trans As SqlTransaction = Nothing) As List(Of clsMorada)
        Dim res As List(Of clsMorada) = New List(Of clsMorada)
        Using myData As New DataTable
            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()

                Using myDataAdapter = New SqlDataAdapter("ver_Moradas", cnn)
                    myDataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                    myDataAdapter.Fill(myData)
                    cnn.Close()
                End Using
            End Using

            If myData IsNot Nothing Then
                For Each dr As DataRow In myData.Rows
                    ' Each DataRow is mapped to a new clsMorada by DALConn.ToType. The empty
                    ' second argument is passed unchanged.
                    Dim umMorada As clsMorada = DALConn.ToType(Of clsMorada)(dr, "")
                    res.Add(umMorada)
                Next
            End If
        End Using
        Return res
    End Function
    ''' <summary>
    ''' Loads the rows that ver_Morada returns for the given key. The whole table is then handed to
    ''' DALConn.getFicha, which decides what object, if any, comes back; res stays Nothing only if
    ''' that helper returns Nothing.
    ''' </summary>
    Public Function Ficha(ByVal Morada As Guid, Optional ByRef conn As SqlConnection = Nothing, Optional ByRef trans As SqlTransaction = Nothing) As clsMorada
        Dim res As clsMorada = Nothing
        Using myData As New DataTable
            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using myDataAdapter = New SqlDataAdapter("ver_Morada", cnn)
                    myDataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                    myDataAdapter.SelectCommand.Parameters.AddWithValue("@Morada", Morada)
                    myDataAdapter.Fill(myData)
                    cnn.Close()
                End Using
            End Using
            ' The mapping happens after the connection is disposed, since the DataTable already
            ' holds all the rows in memory.
            res = DALConn.getFicha(Of clsMorada)(myData, "")
        End Using
        Return res
    End Function
    ''' <summary>
    ''' Takes no key or connection; it reads the getTiposMorada result and maps it to TipoMorada
    ''' objects with DALConn.getLista.
    ''' </summary>
    Public Function TiposMorada() As List(Of TipoMorada)
        Using myData As New DataTable
            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using myDataAdapter = New SqlDataAdapter("getTiposMorada", cnn)
                    myDataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                    myDataAdapter.Fill(myData)
                    cnn.Close()
                End Using
            End Using
            ' Returning from inside the Using still disposes myData, but only after getLista has
            ' built the list from it.
            Return DALConn.getLista(Of TipoMorada)(myData, "")
        End Using
    End Function
End Class
