' Fetches the contact function records through the getContactoFuncoes stored procedure and maps
' the resulting table to ContactoFuncao objects with DALConn.getLista. GetInstance creates one
' shared instance on the first call.
Imports System.Data.SqlClient


Imports Classes

Public Class ContactoFuncoes
    Inherits dalBase
    Private Shared MinhaInstancia As ContactoFuncoes
    Public Shared Function GetInstance() As ContactoFuncoes
        If MinhaInstancia Is Nothing Then MinhaInstancia = New ContactoFuncoes
        Return MinhaInstancia
    End Function

    Public Function Lista() As List(Of ContactoFuncao)

        Using dt As New DataTable
            Using cnn As New SqlConnection(DALConn.StringCnn)

                cnn.Open()
                Using da As New SqlDataAdapter("getContactoFuncoes", cnn)

                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.Fill(dt)

                    cnn.Close()
                End Using
            End Using

            If dt IsNot Nothing Then

                ' The rows are already held in dt by Fill, so they can be mapped after the
                ' connection has been disposed.
                Dim result As List(Of ContactoFuncao) = DALConn.getLista(Of ContactoFuncao)(dt, "")
                Return result
            End If

            Return Nothing
        End Using
    End Function

End Class
