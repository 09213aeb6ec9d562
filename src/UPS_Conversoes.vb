' Reads the UPS conversion records through the verUPSConversoes procedure and maps them into
' UPS_Conta objects, served from one lazily created shared instance.
Imports Transportes.Global.Common.TextFormat

Public Class UPS_Conversoes
    Inherits dalBase

    Private Shared MinhaInstancia As UPS_Conversoes

    Public Shared Function GetInstance() As UPS_Conversoes
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New UPS_Conversoes
        End If
        Return MinhaInstancia
    End Function

    ''' <summary>
    ''' Opens and closes a connection of its own, and maps the filled table only after that
    ''' connection is released.
    ''' </summary>
    Public Function Lista() As List(Of Classes.UPS_Conta)
        Using DT As New DataTable
            Using Cn As New Data.SqlClient.SqlConnection(DALConn.StringCnn)
                Cn.Open()
                Using Sq As New System.Data.SqlClient.SqlDataAdapter("verUPSConversoes", Cn)
                    Sq.SelectCommand.CommandType = CommandType.StoredProcedure
                    Sq.Fill(DT)
                    Cn.Close()
                End Using
            End Using
            If Not DT Is Nothing Then
                Return DALConn.getLista(Of Classes.UPS_Conta)(DT, "")
            End If
        End Using
        Return Nothing
    End Function


End Class
