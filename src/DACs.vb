' Reads and deletes GoExpressDAC records through stored procedures. getDACs fills a table and maps
' it with DALConn.getLista. deleteDACs sends every ID in a single XML string inside a transaction.
' Unlike the other classes here, it does not inherit dalBase.
Imports System.Data.SqlClient


Imports Classes

Public Class DACs
    Private Shared MinhaInstancia As DACs
    Public Shared Function GetInstance() As DACs
        If MinhaInstancia Is Nothing Then MinhaInstancia = New DACs
        Return MinhaInstancia
    End Function

    Public Function getDACs() As List(Of GoExpressDAC)
        Using dt As New DataTable
            Using cnn As New SqlConnection(DALConn.StringCnn)

                cnn.Open()

                Using da As New SqlDataAdapter("getGoExpressDACs", cnn)

                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.Fill(dt)

                    cnn.Close()

                End Using

            End Using

            Dim result As List(Of GoExpressDAC) = DALConn.getLista(Of GoExpressDAC)(dt, "")
            Return result
        End Using
    End Function

    Public Sub deleteDACs(IDs As List(Of Guid))

        Using dt As New DataTable
            Using sqlCnn As New SqlConnection(DALConn.StringCnn)

                sqlCnn.Open()

                Using SqlTrans = sqlCnn.BeginTransaction

                    Using sqlCmd As New SqlCommand("deleteGoExpressDACs", sqlCnn, SqlTrans)

                        sqlCmd.CommandType = CommandType.StoredProcedure
                        ' Builds the XML by joining the text forms of the Guids. Two IDs a and b
                        ' give <DACS><ID>a</ID><ID>b</ID></DACS>. An empty list gives one empty ID
                        ' element.
                        sqlCmd.Parameters.AddWithValue("@DACs", "<DACS><ID>" + String.Join("</ID><ID>", IDs.ToArray) + "</ID></DACS>")
                        sqlCmd.ExecuteNonQuery()

                    End Using

                    ' Commit is reached only if the delete succeeded; if ExecuteNonQuery throws,
                    ' the transaction is disposed uncommitted and rolled back.
                    SqlTrans.Commit()

                    sqlCnn.Close()

                End Using

            End Using
        End Using

    End Sub
End Class
