' Fetches log entries for one operator within a date range through the getOperadorLogs stored
' procedure and converts the filled table with getLista; GetInstance hands out one shared
' instance.
Option Explicit On

Imports Classes

Public Class Logs
    Inherits dalBase

    Private Shared MinhaInstancia As Logs

    Shared Function GetInstance() As Logs
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New Logs()
        End If
        Return MinhaInstancia
    End Function

    Function getOperadorLogs(Operador As String, DataInicio As Date, DataFim As Date) As List(Of Log)

        ' Starts as an empty list, which is then replaced by the getLista result.
        Dim resultado As List(Of Log) = New List(Of Log)

        Using dt As DataTable = New DataTable()

            Using cn As New SqlClient.SqlConnection(StringCnn)
                cn.Open()

                Using da As New SqlClient.SqlDataAdapter("getOperadorLogs", cn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    ' All three arguments go through NullValueDB before binding, the Date
                    ' arguments included, so the procedure receives whatever that helper produces
                    ' for each value.
                    da.SelectCommand.Parameters.AddWithValue("@Operador", NullValueDB(Operador))
                    da.SelectCommand.Parameters.AddWithValue("@DataInicio", NullValueDB(DataInicio))
                    da.SelectCommand.Parameters.AddWithValue("@DataFim", NullValueDB(DataFim))
                    da.Fill(dt)
                    cn.Close()
                End Using
            End Using

            If dt IsNot Nothing Then
                resultado = getLista(Of Log)(dt)
            End If
        End Using

        Return resultado

    End Function


End Class
