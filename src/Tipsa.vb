' Retrieves every Tipsa account through the getContasTipsa stored procedure and converts the
' filled table to ContaTipsa objects with DALConn.getLista. A single shared instance is created on
' the first GetInstance call.
Imports System.Data.SqlClient


Imports Classes


Public Class Tipsa
    Inherits dalBase

    Private Shared MinhaInstancia As Tipsa
    Public Shared Function GetInstance() As Tipsa
        If MinhaInstancia Is Nothing Then MinhaInstancia = New Tipsa
        Return MinhaInstancia
    End Function

    Public Function Lista() As List(Of ContaTipsa)

        Using dt As New DataTable
            Using cnn As New SqlConnection(DALConn.StringCnn)

                cnn.Open()
                Using da As New SqlDataAdapter("getContasTipsa", cnn)

                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.Fill(dt)

                    cnn.Close()
                End Using
            End Using

            ' Runs outside the connection's Using block because Fill has already loaded the rows
            ' into dt.
            Dim result As List(Of ContaTipsa) = DALConn.getLista(Of ContaTipsa)(dt, "")
            Return result

        End Using
    End Function

End Class
