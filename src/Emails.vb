Imports System.Data.SqlClient


Imports Transportes.Global.Common.TextFormat

Imports Classes

Public Class Emails
    ''' <summary>
    ''' Shared instance; stays Nothing until GetInstance first runs.
    ''' </summary>
    Private Shared MinhaInstancia As Emails
    Public Shared Function GetInstance() As Emails
        ' Created on the first call only; later calls return the same object.
        If MinhaInstancia Is Nothing Then MinhaInstancia = New Emails
        Return MinhaInstancia
    End Function

    ''' <summary>
    ''' Serializes the whole email and passes it to the RegistarEnvioEmail procedure within one
    ''' transaction.
    ''' </summary>
    Public Sub Enviar(umEmail As Classes.Email)

        Using sqlCnn As New SqlConnection(DALConn.StringCnn)
            sqlCnn.Open()
            Using SqlTrans = sqlCnn.BeginTransaction
                Using sqlCmd As New SqlCommand("RegistarEnvioEmail", sqlCnn, SqlTrans)
                    sqlCmd.CommandType = CommandType.StoredProcedure
                    ' The procedure gets one text parameter, so its expected format follows
                    ' SerializeObject.
                    sqlCmd.Parameters.AddWithValue("@umEmail", TextFormatHelper.SerializeObject(umEmail))

                    sqlCmd.ExecuteNonQuery()
                End Using
                ' If the command throws, the transaction is disposed uncommitted and the record is
                ' rolled back.
                SqlTrans.Commit()


            End Using
        End Using
    End Sub

End Class
