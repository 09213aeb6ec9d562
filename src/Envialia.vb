' Reads the Envialia account list through one shared instance: GetInstance creates the object on
' first use, and Lista runs a stored procedure and turns the returned rows into ContaEnvialia
' objects.
Imports System.Data
Imports System.Data.SqlClient

Public Class Envialia
    Inherits dalBase

#Region "Enviálias"

    Private Shared MinhaInstancia As Envialia

    Public Shared Function GetInstance() As Envialia
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New Envialia
        End If
        Return MinhaInstancia
    End Function

    Public Function Lista() As List(Of Classes.ContaEnvialia)
        Using dt As New DataTable()
            Using sqlConnection1 As New SqlConnection(StringCnn)
                sqlConnection1.Open()
                Using sdaProdutos As New SqlDataAdapter("getContasEnvialia", sqlConnection1)
                    sdaProdutos.SelectCommand.CommandType = CommandType.StoredProcedure
                    sdaProdutos.Fill(dt)
                    sqlConnection1.Close()
                End Using
            End Using
            ' The table is mapped after the connection block has ended, so getLista works only on
            ' the rows already copied into dt.
            Return getLista(Of Classes.ContaEnvialia)(dt, "")
        End Using
    End Function
#End Region
End Class
