' Serves the box-receiving flow in logistics: one query lists a client's packing lists, another
' lists the boxes of a packing list, and a command opens a packing list in the database. Each
' member opens its own connection from StringCnn, runs one stored procedure with one parameter and
' closes the connection. The calls therefore share no state besides the lazily created singleton
' from GetInstance.
Imports System.Data
Imports System.Data.SqlClient
Namespace Logistica
    Public Class EntradasCaixa
        Inherits dalBase

#Region "Entrada de Caixas"

        Private Shared MinhaInstancia As EntradasCaixa

        ''' <summary>
        ''' The first call creates the instance, and every later call returns that same object.
        ''' </summary>
        Public Shared Function GetInstance() As EntradasCaixa
            If MinhaInstancia Is Nothing Then
                MinhaInstancia = New EntradasCaixa
            End If
            Return MinhaInstancia
        End Function

        Public Function getClientePackingListsEntradaCaixas(ByVal Cliente As String) As List(Of Classes.Logistica.PackingListCaixa)
            Dim Lista As List(Of Classes.Logistica.PackingListCaixa) = Nothing
            Using dt As New DataTable()
                Using sqlConnection1 As New SqlConnection(StringCnn)
                    sqlConnection1.Open()
                    Using sdaMovs As New SqlDataAdapter("getClientePackingListsEntradaCaixas", sqlConnection1)
                        sdaMovs.SelectCommand.CommandType = CommandType.StoredProcedure
                        sdaMovs.SelectCommand.Parameters.AddWithValue("@Cliente", Cliente)
                        sdaMovs.Fill(dt)
                        sqlConnection1.Close()
                    End Using
                End Using
                ' Mapping happens after the connection has been disposed, so the rows are read
                ' only from the in-memory table.
                If dt IsNot Nothing Then Lista = getLista(Of Classes.Logistica.PackingListCaixa)(dt, "")
            End Using
            Return Lista
        End Function

        Public Function getClienteCaixasEntradaCaixas(ByVal PackingList As String) As List(Of Classes.Logistica.EntradaCaixa)
            Dim Lista As List(Of Classes.Logistica.EntradaCaixa) = Nothing
            Using dt As New DataTable()
                Using sqlConnection1 As New SqlConnection(StringCnn)
                    sqlConnection1.Open()
                    Using sdaMovs As New SqlDataAdapter("getClienteCaixasEntradaCaixas", sqlConnection1)
                        sdaMovs.SelectCommand.CommandType = CommandType.StoredProcedure
                        ' Boxes are selected by the packing list value alone, and no client filter
                        ' is applied here.
                        sdaMovs.SelectCommand.Parameters.AddWithValue("@PackingList", PackingList)
                        sdaMovs.Fill(dt)
                        sqlConnection1.Close()
                    End Using
                End Using
                If dt IsNot Nothing Then Lista = getLista(Of Classes.Logistica.EntradaCaixa)(dt, "")
            End Using
            Return Lista
        End Function

        Public Sub AbrirPackingList(PackingList As String)
            Using sqlConnection1 As New SqlConnection(StringCnn)
                sqlConnection1.Open()
                Using cmd As New SqlCommand("AbrirPackingList", sqlConnection1)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@PackingList", PackingList)
                    ' The affected-row count from ExecuteNonQuery is discarded, so the caller gets
                    ' no sign of whether a packing list matched. Only a database error surfaces,
                    ' as an exception.
                    cmd.ExecuteNonQuery()
                    sqlConnection1.Close()
                End Using
            End Using
        End Sub

#End Region
    End Class
End Namespace
