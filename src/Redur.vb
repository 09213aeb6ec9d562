' Loads all Redur accounts through the getContasRedur stored procedure and maps the filled table
' to ContaRedur objects with DALConn.getLista. GetInstance creates one shared instance and then
' reuses it.
Imports System.Data.SqlClient

Imports Classes


Public Class Redur
    Inherits dalBase

    Private Shared MinhaInstancia As Redur
    Public Shared Function GetInstance() As Redur
        If MinhaInstancia Is Nothing Then MinhaInstancia = New Redur
        Return MinhaInstancia
    End Function
    Public Function Lista() As List(Of ContaRedur)
        Using dt As New DataTable
            Using cnn As New SqlConnection(DALConn.StringCnn)

                cnn.Open()
                Using da As New SqlDataAdapter("getContasRedur", cnn)

                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.Fill(dt)

                    cnn.Close()
                End Using
            End Using

            ' Mapping runs after the connection is disposed, since dt already holds the rows.
            Dim result As List(Of ContaRedur) = DALConn.getLista(Of ContaRedur)(dt, "")
            Return result

        End Using
    End Function
End Class
