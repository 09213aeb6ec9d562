' Loads the Comercial records through the verComerciais stored procedure and converts the filled
' table with DALConn.getLista. GetInstance returns one shared instance that it creates on first
' use.
Imports System.Data.SqlClient


Imports Classes

Public Class Comerciais
    Inherits dalBase
    Private Shared MinhaInstancia As Comerciais
    Public Shared Function GetInstance() As Comerciais
        If MinhaInstancia Is Nothing Then MinhaInstancia = New Comerciais
        Return MinhaInstancia
    End Function

    Public Function Lista() As List(Of Comercial)
        Using dt As New DataTable
            Using cnn As New SqlConnection(DALConn.StringCnn)

                cnn.Open()
                Using da As New SqlDataAdapter("verComerciais", cnn)

                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.Fill(dt)

                    cnn.Close()
                End Using
            End Using

            If dt IsNot Nothing Then

                ' Conversion happens after the connection is closed, since Fill has already loaded
                ' every row into dt.
                Dim result As List(Of Comercial) = DALConn.getLista(Of Comercial)(dt, "")
                Return result
            End If

            Return Nothing
        End Using
    End Function

End Class
