' Reads and writes commercial zones in SQL Server through stored procedures, with one shared
' instance. Each method opens its own connection from DALConn.StringCnn, runs one procedure and
' closes the connection before returning. Inserir and Alterar send a Zona's Zona and Descricao
' through DALConn.NullValueDB. Lista loads the procedure's rows into a DataTable and has
' DALConn.getLista turn them into Zona objects. Besides the singleton, no state is kept between
' calls.
Imports System.Data.SqlClient
Imports Classes

Public Class Zonas

    Private Shared MinhaInstancia As Zonas                      'Irá conter a insatância unica do objecto Implementa o singleton

    ''' <summary>
    ''' Creation is lazy: the first call builds the instance and later calls return that same
    ''' object, so every caller shares one Zonas.
    ''' </summary>
    Public Shared Function GetInstance() As Zonas              'Este método será invocado para devolver a instância unica do objecto
        If (MinhaInstancia Is Nothing) Then                     'Caso não exista uma instancia , devemos criar uma
            MinhaInstancia = New Zonas()                        'Criar uma nova instância
        End If
        Return MinhaInstancia                                   'Devolve sempre a instancia do objecto
    End Function

    Public Sub Inserir(ByRef registo As Zona)                           'Cria-se o método para inserir uma Zona
        Using oConnection As New SqlConnection(DALConn.StringCnn)
            oConnection.Open()
            Using oCommand As New SqlCommand("InserirZona_Comercial", oConnection)
                oCommand.CommandType = CommandType.StoredProcedure
                oCommand.Parameters.AddWithValue("@Zona", DALConn.NullValueDB(registo.Zona))
                oCommand.Parameters.AddWithValue("@Descricao", DALConn.NullValueDB(registo.Descricao))
                oCommand.ExecuteNonQuery()
                oConnection.Close()
            End Using
        End Using
    End Sub
    Public Sub Eliminar(ByVal Zona As String, Optional ByRef conn As SqlConnection = Nothing, Optional ByRef trans As SqlTransaction = Nothing)
        Using oConnection As New SqlConnection(DALConn.StringCnn)
            oConnection.Open()
            Using oCommand As New SqlCommand("EliminarZona_Comercial", oConnection)
                oCommand.CommandType = CommandType.StoredProcedure
                ' The key is sent as given, without the NullValueDB conversion that Inserir and
                ' Alterar apply to their fields.
                oCommand.Parameters.AddWithValue("@Zona", (Zona))
                oCommand.ExecuteNonQuery()
                oConnection.Close()
            End Using
        End Using
    End Sub

    Public Sub Alterar(ByRef registo As Zona)                           'Cria-se o método para alterar uma Zona
        Using oConnection As New SqlConnection(DALConn.StringCnn)
            oConnection.Open()
            Using oCommand As New SqlCommand("AlterarZona_Comercial", oConnection)
                oCommand.CommandType = CommandType.StoredProcedure
                oCommand.Parameters.AddWithValue("@Zona", DALConn.NullValueDB(registo.Zona))
                oCommand.Parameters.AddWithValue("@Descricao", DALConn.NullValueDB(registo.Descricao))
                oCommand.ExecuteNonQuery()
                oConnection.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The result starts as an empty list, so a caller gets an empty list rather than Nothing; when
    ''' the table is filled, getLista maps its rows to Zona objects.
    ''' </summary>
    Public Function Lista() As List(Of Zona)
        Lista = New List(Of Zona)
        Using oTabela As New DataTable
            Using ocon As New SqlConnection(DALConn.StringCnn)
                ocon.Open()
                ' The adapter runs getZonas_Comerciais as a stored procedure; the connection is
                ' already open, so Fill leaves it open and the later Close shuts it.
                Using oCmd As New SqlDataAdapter("getZonas_Comerciais", ocon)
                    oCmd.SelectCommand.CommandType = CommandType.StoredProcedure
                    oCmd.Fill(oTabela)
                    ocon.Close()
                End Using
            End Using
            If Not (oTabela Is Nothing) Then
                Lista = DALConn.getLista(Of Classes.Zona)(oTabela, "")
            End If
        End Using
    End Function

End Class
