' Replacement for Enterprise Library Data's SqlDatabase (the library is not served by the package registry):
' a Database on System.Data.SqlClient with the connection string it is given.
Imports System.Data.SqlClient

Namespace Microsoft.Practices.EnterpriseLibrary.Data.Sql
    Public Class SqlDatabase
        Inherits Database

        Public Sub New(connectionString As String)
            MyBase.New(connectionString, SqlClientFactory.Instance)
        End Sub
    End Class
End Namespace
