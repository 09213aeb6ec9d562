' Gives access to GoExpress accounts through one lazily created shared instance: Ficha fetches a
' single account by its code and Lista fetches all accounts. Both open a connection from the
' inherited StringCnn and fill a DataTable from a stored procedure. They then hand that table to
' an inherited mapper, getFicha or getLista.
Imports System.Data
Imports System.Data.SqlClient
Public Class GoExpress
    Inherits dalBase

#Region "GoExpress"

    Private Shared MinhaInstancia As GoExpress

    Public Shared Function GetInstance() As GoExpress
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New GoExpress
        End If
        Return MinhaInstancia
    End Function

    Public Function Ficha(ByVal Conta As String) As Classes.ContaGoExpress
        Using dt As New DataTable()
            Using sqlConnection1 As New SqlConnection(StringCnn)
                sqlConnection1.Open()
                Using sdaProdutos As New SqlDataAdapter("getContaGoExpress", sqlConnection1)
                    sdaProdutos.SelectCommand.CommandType = CommandType.StoredProcedure
                    ' The account code is sent as @Conta, and AddWithValue infers the SQL type
                    ' from the .NET String.
                    sdaProdutos.SelectCommand.Parameters.AddWithValue("@Conta", Conta)
                    sdaProdutos.Fill(dt)
                    sqlConnection1.Close()
                End Using
            End Using
            ' getFicha receives the whole table, so how it handles zero or several matching rows
            ' is decided there, not here.
            Return getFicha(Of Classes.ContaGoExpress)(dt, "")
        End Using
    End Function

    Public Function Lista() As List(Of Classes.ContaGoExpress)
        Using dt As New DataTable()
            Using sqlConnection1 As New SqlConnection(StringCnn)
                sqlConnection1.Open()
                Using sdaProdutos As New SqlDataAdapter("getContasGoExpress", sqlConnection1)
                    sdaProdutos.SelectCommand.CommandType = CommandType.StoredProcedure
                    sdaProdutos.Fill(dt)
                    sqlConnection1.Close()
                End Using
            End Using
            Return getLista(Of Classes.ContaGoExpress)(dt, "")
        End Using
    End Function
#End Region
End Class
