' Exposes task, task-schedule and SMS operations that are all backed by SQL Server stored
' procedures, reached through one shared instance from GetInstance. Every method opens its own
' connection from DALConn.StringCnn, runs one named procedure and closes the connection, so no
' connection spans two calls. Reads fill a DataTable and convert it into typed lists with
' DALConn.getLista. Writes pass either a whole object serialized by
' TextFormatHelper.SerializeObject or a few scalar values, such as an ID and the operator name.
' The class keeps no state besides its shared instance.
Imports System.Data.SqlClient
Imports Transportes.Global.Common.TextFormat

''' <summary>
''' Inherits DAL.dalBase, but every method here takes its connection string and conversions from
''' DALConn directly.
''' </summary>
Public Class TransTasks
    Inherits DAL.dalBase
    Shared MinhaInstancia As TransTasks

    ''' <summary>
    ''' Creates the shared instance on the first call; later calls return the same object.
    ''' </summary>
    Public Shared Function GetInstance() As TransTasks
        If MinhaInstancia Is Nothing Then MinhaInstancia = New TransTasks
        Return MinhaInstancia
    End Function

    ''' <summary>
    ''' Returns the rows of getTasks as Classes.Task. The conversion runs after the connection has
    ''' been released, while the DataTable is still alive inside its Using block.
    ''' </summary>
    Public Function Lista() As List(Of Classes.Task)
        Dim Lst As List(Of Classes.Task) = Nothing
        Using dt As New DataTable()
            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using cmd As New SqlDataAdapter("getTasks", cnn)
                    cmd.SelectCommand.CommandType = CommandType.StoredProcedure
                    cmd.Fill(dt)
                    cnn.Close()
                End Using
            End Using
            If dt IsNot Nothing Then
                Lst = DALConn.getLista(Of Classes.Task)(dt, "")
            End If
        End Using
        Return Lst
    End Function
    Public Sub Gravar(umaTask As Classes.Task)
        Using cnn As New SqlClient.SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using cmd As New SqlClient.SqlCommand("GravarTransTalkTask", cnn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@task", TextFormatHelper.SerializeObject(umaTask))
                cmd.ExecuteNonQuery()
                cnn.Close()
            End Using
        End Using

    End Sub
    ''' <summary>
    ''' Records a run's outcome from the task's Id and Erro, with Erro passed through
    ''' DALConn.NullValueDB before binding. RegistarInicioExecucao, by contrast, takes only the Guid
    ''' and not a Task.
    ''' </summary>
    Public Sub RegistarExecucao(umaTask As Classes.Task)
        Using cnn As New SqlClient.SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using cmd As New SqlClient.SqlCommand("RegistarResultadoTask", cnn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@ID", umaTask.Id)
                cmd.Parameters.AddWithValue("@Erro", DALConn.NullValueDB(umaTask.Erro))
                cmd.ExecuteNonQuery()
                cnn.Close()
            End Using
        End Using
    End Sub
    Public Sub RegistarInicioExecucao(TaskId As Guid)
        Using cnn As New SqlClient.SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using cmd As New SqlClient.SqlCommand("RegistarInicioTask", cnn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@ID", TaskId)
                cmd.ExecuteNonQuery()
                cnn.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Sends only the operator name, so which records are finalized is decided entirely inside
    ''' FinalizarFaturacao.
    ''' </summary>
    Public Sub FinalizarFaturacao(Operador As String)
        Using cnn As New SqlClient.SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using cmd As New SqlClient.SqlCommand("FinalizarFaturacao", cnn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Operador", Operador)
                cmd.ExecuteNonQuery()
                cnn.Close()
            End Using
        End Using
    End Sub


    Public Function ListaPendentes(Parametros As Classes.PesquisaTransTalkPendentes) As List(Of Classes.Task)
        Using dt As New DataTable()
            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using cmd As New SqlDataAdapter("getTasksPendentes", cnn)
                    cmd.SelectCommand.CommandType = CommandType.StoredProcedure
                    cmd.SelectCommand.Parameters.AddWithValue("@Dia", Parametros.Dia)
                    cmd.SelectCommand.Parameters.AddWithValue("@Estado", If(Parametros.Estado.HasValue, Parametros.Estado, DBNull.Value))
                    cmd.SelectCommand.Parameters.AddWithValue("@Tipo", If(String.IsNullOrEmpty(Parametros.Tipo), DBNull.Value, Parametros.Tipo))
                    cmd.Fill(dt)
                    cnn.Close()
                End Using
            End Using
            ' Returning inside the Using still disposes the DataTable, after getLista has built
            ' the list.
            Return DALConn.getLista(Of Classes.Task)(dt, "")
        End Using
    End Function

    ''' <summary>
    ''' Reset and Arquivar have the same shape: the task Guid and the operator name go to their
    ''' procedure and nothing is read back. A caller learns of a failure only through an exception
    ''' from ExecuteNonQuery.
    ''' </summary>
    Public Sub Reset(ID As Guid, Operador As String)
        Using cnn As New SqlClient.SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using cmd As New SqlClient.SqlCommand("ResetTransTalkTask", cnn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Id", ID)
                cmd.Parameters.AddWithValue("@Operador", Operador)
                cmd.ExecuteNonQuery()
                cnn.Close()
            End Using
        End Using
    End Sub
    Public Sub Arquivar(ID As Guid, Operador As String)
        Using cnn As New SqlClient.SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using cmd As New SqlClient.SqlCommand("ArquivarTransTalkTask", cnn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Id", ID)
                cmd.Parameters.AddWithValue("@Operador", Operador)
                cmd.ExecuteNonQuery()
                cnn.Close()
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Takes the same parameters and NULL handling as ListaPendentes but calls
    ''' getTransTalkTasksDia, so the two methods have to change together when the search fields
    ''' change.
    ''' </summary>
    Public Function Historico(Parametros As Classes.PesquisaTransTalkPendentes) As List(Of Classes.Task)
        Using dt As New DataTable()
            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using cmd As New SqlDataAdapter("getTransTalkTasksDia", cnn)
                    cmd.SelectCommand.CommandType = CommandType.StoredProcedure
                    cmd.SelectCommand.Parameters.AddWithValue("@Dia", Parametros.Dia)
                    cmd.SelectCommand.Parameters.AddWithValue("@Estado", If(Parametros.Estado.HasValue, Parametros.Estado, DBNull.Value))
                    cmd.SelectCommand.Parameters.AddWithValue("@Tipo", If(String.IsNullOrEmpty(Parametros.Tipo), DBNull.Value, Parametros.Tipo))
                    cmd.Fill(dt)
                    cnn.Close()
                End Using
            End Using
            Return DALConn.getLista(Of Classes.Task)(dt, "")
        End Using
    End Function
    ''' <summary>
    ''' Passes no input, so what gets scheduled depends only on the procedure and the database
    ''' contents.
    ''' </summary>
    Public Sub AgendarTasks()
        Using cnn As New SqlClient.SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using cmd As New SqlClient.SqlCommand("AgendarTasks", cnn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.ExecuteNonQuery()
                cnn.Close()
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Loads the task types from getTransTalkTipos into Classes.TransTalkTipo objects.
    ''' </summary>
    Public Function Tipos() As List(Of Classes.TransTalkTipo)
        Using dt As New DataTable()
            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using cmd As New SqlDataAdapter("getTransTalkTipos", cnn)
                    cmd.SelectCommand.CommandType = CommandType.StoredProcedure
                    cmd.Fill(dt)
                    cnn.Close()
                End Using
            End Using
            Return DALConn.getLista(Of Classes.TransTalkTipo)(dt, "")
        End Using
    End Function
    ''' <summary>
    ''' Passes the phone number and text to EnviarSMS unchanged, with no formatting or length check
    ''' here, and reads no result back.
    ''' </summary>
    Public Sub EnviarSms(Telefone As String, Mensagem As String)
        Using dt As New DataTable()
            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using cmd As New SqlCommand("EnviarSMS", cnn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@Telefone", Telefone)
                    cmd.Parameters.AddWithValue("@Mensagem", Mensagem)
                    cmd.ExecuteNonQuery()
                    cnn.Close()
                End Using
            End Using
        End Using
    End Sub
#Region "TransTalk Schedule"

    ''' <summary>
    ''' Lists schedules for a type. tipo goes through DALConn.NullValueDB, so the procedure receives
    ''' whatever that helper makes of a missing value.
    ''' </summary>
    Public Function ListaTalksSchedule(tipo As String) As List(Of Classes.TalkSchedule)
        Dim Lst As List(Of Classes.TalkSchedule) = Nothing
        Using dt As New DataTable()
            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using cmd As New SqlDataAdapter("getTasksSchedule", cnn)
                    cmd.SelectCommand.CommandType = CommandType.StoredProcedure
                    cmd.SelectCommand.Parameters.AddWithValue("@Tipo", DALConn.NullValueDB(tipo))
                    cmd.Fill(dt)
                    cnn.Close()
                End Using
            End Using
            If dt IsNot Nothing Then
                Lst = DALConn.getLista(Of Classes.TalkSchedule)(dt, "")
            End If
        End Using
        Return Lst
    End Function
    Public Sub ExecutarTransTalkSchedule(ID As Guid, Operador As String)
        Using cnn As SqlConnection = New SqlConnection(DALConn.StringCnn)
            cnn.Open()

            Using cmd As SqlCommand = New SqlCommand("ExecutarTransTalkSchedule", cnn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@ID", ID)
                cmd.Parameters.AddWithValue("@Operador", Operador)
                cmd.ExecuteNonQuery()
                cnn.Close()
            End Using
        End Using
    End Sub
    Public Sub GravarTransTalkSchedule(umaTask As Classes.TalkSchedule)
        Using cnn As New SqlClient.SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using cmd As New SqlClient.SqlCommand("GravarTransTalkSchedule", cnn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@task", TextFormatHelper.SerializeObject(umaTask))
                cmd.ExecuteNonQuery()
                cnn.Close()
            End Using
        End Using

    End Sub

    Public Sub DuplicarTransTalkSchedule(ID As Guid, Operador As String)
        Using cnn As SqlConnection = New SqlConnection(DALConn.StringCnn)
            cnn.Open()

            Using cmd As SqlCommand = New SqlCommand("DuplicarTransTalkSchedule", cnn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@ID", ID)
                cmd.Parameters.AddWithValue("@Operador", Operador)
                cmd.ExecuteNonQuery()
                cnn.Close()
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' The deletion takes place inside the procedure; this method asks for no confirmation and
    ''' returns nothing.
    ''' </summary>
    Public Sub EliminarTransTalkSchedule(ID As Guid, Operador As String)
        Using cnn As SqlConnection = New SqlConnection(DALConn.StringCnn)
            cnn.Open()

            Using cmd As SqlCommand = New SqlCommand("EliminarTransTalkSchedule", cnn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@ID", ID)
                cmd.Parameters.AddWithValue("@Operador", Operador)
                cmd.ExecuteNonQuery()
                cnn.Close()
            End Using
        End Using
    End Sub

#End Region
End Class
