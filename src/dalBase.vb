''' <summary>
''' Base class for the data-access classes, derived from DALConn. It holds a lazily created shared
''' instance and a lookup that loads UPS payment types from getTiposPagamentoUPS into a typed list.
''' </summary>
Public Class dalBase
    Inherits DALConn

    Private Shared MinhaInstancia As dalBase

    Public Shared Function GetInstance() As dalBase

        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New dalBase
        End If
        Return MinhaInstancia
    End Function

    Public Function getTiposPagamentoUPS() As List(Of Classes.clsTiposPagamentoUPS)
        Using data As New DataTable
            Using conn As New SqlClient.SqlConnection(DALConn.StringCnn)
                conn.Open()
                Using da As New SqlClient.SqlDataAdapter("getTiposPagamentoUPS", conn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.Fill(data)
                End Using
            End Using
            ' The list is fully built before the Using blocks dispose the table.
            Return DALConn.getLista(Of Classes.clsTiposPagamentoUPS)(data, "")
        End Using
    End Function



End Class
