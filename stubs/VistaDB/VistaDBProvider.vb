' Replacement for VistaDB.Provider (VistaDB is not served by the package registry): the connection, command
' and data adapter that DAL uses, handing on to Microsoft.Data.Sqlite. The file named by "Data Source" is an
' SQLite file; an "Open Mode" that ends in ReadOnly opens it read-only; the password is not checked.
Imports System.Data.Common
Imports Microsoft.Data.Sqlite

Namespace VistaDB.Provider
    Public Class VistaDBConnection
        Implements IDisposable

        Friend ReadOnly Sqlite As SqliteConnection

        Public Sub New(connectionString As String)
            Dim dados As New DbConnectionStringBuilder() With {.ConnectionString = connectionString}
            Dim cs As New SqliteConnectionStringBuilder() With {.DataSource = CStr(dados("Data Source"))}
            Dim modo As Object = Nothing
            If dados.TryGetValue("Open Mode", modo) AndAlso CStr(modo).EndsWith("ReadOnly", StringComparison.OrdinalIgnoreCase) Then
                cs.Mode = SqliteOpenMode.ReadOnly
            End If
            Sqlite = New SqliteConnection(cs.ToString())
        End Sub

        Public Sub Open()
            Sqlite.Open()
        End Sub

        Public Sub Close()
            Sqlite.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Sqlite.Dispose()
        End Sub
    End Class

    Public Class VistaDBCommand
        Implements IDisposable

        Friend ReadOnly Sqlite As New SqliteCommand()
        Private _Connection As VistaDBConnection

        Public Property Connection As VistaDBConnection
            Get
                Return _Connection
            End Get
            Set(value As VistaDBConnection)
                _Connection = value
                Sqlite.Connection = value?.Sqlite
            End Set
        End Property

        Public Property CommandText As String
            Get
                Return Sqlite.CommandText
            End Get
            Set(value As String)
                Sqlite.CommandText = value
            End Set
        End Property

        Public ReadOnly Property Parameters As SqliteParameterCollection
            Get
                Return Sqlite.Parameters
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            Sqlite.Dispose()
        End Sub
    End Class

    Public Class VistaDBDataAdapter
        Implements IDisposable

        Public Property SelectCommand As VistaDBCommand

        ''' <summary>Adds the rows of the select as one table of the DataSet and returns their count.</summary>
        Public Function Fill(dataSet As DataSet) As Integer
            Dim tabela As New DataTable("Table" & If(dataSet.Tables.Count = 0, "", dataSet.Tables.Count.ToString()))
            Using leitor As SqliteDataReader = SelectCommand.Sqlite.ExecuteReader()
                tabela.Load(leitor)
            End Using
            dataSet.Tables.Add(tabela)
            Return tabela.Rows.Count
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
