' Reads registered DAC waybill data through one stored procedure, as a table for a shipment or as
' a single number; each method opens and disposes its own connection.
Imports Classes
Imports System.Data.SqlClient
Imports Transportes.Global.Common.TextFormat

Partial Public Class dalCartas_Porte
    Inherits dalBase


    Function Ver_Cartas_Portes_DACs_Cartas(ByVal ID As System.Guid) As DataTable
        Dim Dt As New DataTable
        Using Cx As New SqlClient.SqlConnection(DALConn.StringCnn)
            Cx.Open()
            Using Da As New SqlClient.SqlDataAdapter("Ver_Cartas_Porte_DACs_Registadas_Carta", Cx)
                Da.SelectCommand.CommandType = CommandType.StoredProcedure
                ' The shipment GUID is the only parameter; a GUID with no matching rows leaves the
                ' returned table with no rows.
                Da.SelectCommand.Parameters.AddWithValue("@ID_Envio", ID)
                Da.Fill(Dt)
            End Using
            Cx.Close()
        End Using
        Return Dt
    End Function

    Public Function Numero_CP_Espera_Guias() As Integer
        Using Cx As New SqlClient.SqlConnection(DALConn.StringCnn)
            Cx.Open()
            Dim D
            Using Cmd As New SqlClient.SqlCommand("Ver_Cartas_Porte_DACs_Registadas_Carta", Cx)
                Cmd.CommandType = CommandType.StoredProcedure
                ' ExecuteScalar keeps only the first column of the first row, or gives Nothing
                ' when no rows return.
                D = Cmd.ExecuteScalar
            End Using
            ' Nothing, DBNull or non-numeric values fail IsNumeric, so they yield 0 instead of a
            ' cast error.
            If IsNumeric(D) Then Return CInt(D) Else Return 0
        End Using
    End Function

End Class
