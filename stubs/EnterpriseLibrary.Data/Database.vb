' Replacement for Enterprise Library Data's Database (the library is not served by the package registry):
' only the members that DAL calls, each opening its own connection unless it is given a transaction.
Namespace Microsoft.Practices.EnterpriseLibrary.Data
    Public MustInherit Class Database
        Private ReadOnly _Factory As DbProviderFactory

        Protected Sub New(connectionString As String, factory As DbProviderFactory)
            Me.ConnectionString = connectionString
            _Factory = factory
        End Sub

        Public ReadOnly Property ConnectionString As String

        Public Function CreateConnection() As DbConnection
            Dim cnn As DbConnection = _Factory.CreateConnection()
            cnn.ConnectionString = ConnectionString
            Return cnn
        End Function

        ''' <summary>
        ''' Enterprise Library first asks the server for the procedure's parameters and fills these
        ''' values into them, so each value gets its declared name and type; this stub skips that
        ''' lookup and sends each value with no name and no type of its own.
        ''' </summary>
        Public Function GetStoredProcCommand(storedProcedureName As String, ParamArray parameterValues() As Object) As DbCommand
            Dim cmd As DbCommand = _Factory.CreateCommand()
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = storedProcedureName
            ' Values without names are sent in order, as the procedure declares its parameters: SqlClient names an
            ' unnamed parameter ParameterN when it is added, so the name is emptied again after.
            For Each valor As Object In parameterValues
                Dim p As DbParameter = _Factory.CreateParameter()
                p.Value = If(valor, DBNull.Value)
                cmd.Parameters.Add(p)
                p.ParameterName = ""
            Next
            Return cmd
        End Function

        Public Sub AddInParameter(command As DbCommand, name As String, dbType As DbType, value As Object)
            Dim p As DbParameter = _Factory.CreateParameter()
            p.ParameterName = name
            p.DbType = dbType
            p.Direction = ParameterDirection.Input
            p.Value = If(value, DBNull.Value)
            command.Parameters.Add(p)
        End Sub

        Public Function ExecuteNonQuery(command As DbCommand) As Integer
            Using cnn As DbConnection = Abrir(command)
                Return command.ExecuteNonQuery()
            End Using
        End Function

        Public Function ExecuteNonQuery(command As DbCommand, transaction As DbTransaction) As Integer
            Associar(command, transaction)
            Return command.ExecuteNonQuery()
        End Function

        Public Function ExecuteScalar(command As DbCommand) As Object
            Using cnn As DbConnection = Abrir(command)
                Return command.ExecuteScalar()
            End Using
        End Function

        Public Function ExecuteScalar(command As DbCommand, transaction As DbTransaction) As Object
            Associar(command, transaction)
            Return command.ExecuteScalar()
        End Function

        ''' <summary>The connection closes when the reader is closed.</summary>
        Public Function ExecuteReader(command As DbCommand) As IDataReader
            Dim cnn As DbConnection = Abrir(command)
            Try
                Return command.ExecuteReader(CommandBehavior.CloseConnection)
            Catch
                cnn.Dispose()
                Throw
            End Try
        End Function

        Public Function ExecuteReader(storedProcedureName As String, ParamArray parameterValues() As Object) As IDataReader
            Return ExecuteReader(GetStoredProcCommand(storedProcedureName, parameterValues))
        End Function

        Public Function ExecuteDataSet(command As DbCommand) As DataSet
            Using cnn As DbConnection = Abrir(command)
                Return Preencher(command)
            End Using
        End Function

        Public Function ExecuteDataSet(storedProcedureName As String, ParamArray parameterValues() As Object) As DataSet
            Return ExecuteDataSet(GetStoredProcCommand(storedProcedureName, parameterValues))
        End Function

        Private Function Abrir(command As DbCommand) As DbConnection
            Dim cnn As DbConnection = CreateConnection()
            cnn.Open()
            command.Connection = cnn
            Return cnn
        End Function

        Private Shared Sub Associar(command As DbCommand, transaction As DbTransaction)
            command.Connection = transaction.Connection
            command.Transaction = transaction
        End Sub

        Private Function Preencher(command As DbCommand) As DataSet
            Dim ds As New DataSet()
            Using da As DbDataAdapter = _Factory.CreateDataAdapter()
                da.SelectCommand = command
                da.Fill(ds)
            End Using
            Return ds
        End Function
    End Class
End Namespace
