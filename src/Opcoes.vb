' Reads all options through the getOpcoes stored procedure and converts the filled table with
' getLista; GetInstance creates one shared instance on the first call and returns it afterwards.
Option Explicit On

Imports Classes

Public Class Opcoes
    Inherits dalBase

    Private Shared MinhaInstancia As Opcoes
    Shared Function GetInstance() As Opcoes
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New Opcoes()
        End If
        Return MinhaInstancia
    End Function

    Public Function Lista() As List(Of Opcao)

        ' Starts as Nothing and is replaced by the getLista result once the table has been filled.
        Dim resultado As List(Of Opcao) = Nothing

        Using dt As DataTable = New DataTable

            Using cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(StringCnn)

                cn.Open()

                Using da As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter("getOpcoes", cn)

                    da.SelectCommand.CommandType = CommandType.StoredProcedure

                    da.Fill(dt)

                    cn.Close()

                End Using

            End Using

            If dt IsNot Nothing Then

                resultado = getLista(Of Opcao)(dt)

            End If

        End Using

        Return resultado


    End Function

End Class
