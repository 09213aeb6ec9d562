' Reads the holiday list by running the getFeriados stored procedure on a connection built from
' StringCnn, then hands the filled table to getLista and returns its result; one shared instance
' serves every caller.
Option Explicit On

Imports Classes

Public Class Feriados
    Inherits dalBase

    Private Shared MinhaInstancia As Feriados
    ''' <summary>
    ''' The first call creates the shared instance, and every later call returns that same object.
    ''' </summary>
    Shared Function GetInstance() As Feriados
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New Feriados()
        End If
        Return MinhaInstancia
    End Function

    Public Function Lista() As List(Of Feriado)

        Dim resultado As List(Of Feriado) = Nothing

        Using dt As DataTable = New DataTable

            Using cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(StringCnn)

                cn.Open()

                Using da As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter("getFeriados", cn)

                    da.SelectCommand.CommandType = CommandType.StoredProcedure

                    da.Fill(dt)

                    cn.Close()

                End Using

            End Using

            If dt IsNot Nothing Then

                resultado = getLista(Of Feriado)(dt)

            End If

        End Using

        Return resultado

    End Function
End Class
