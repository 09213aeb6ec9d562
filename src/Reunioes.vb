' Data access for meetings: saving, deleting and reading one meeting, the meeting days and
' meetings of a Comercial identified by Guid, lookup lists of meeting types and methods, and a
' list of entities filtered by an optional type. Writes run inside a transaction on a connection
' opened from StringCnn. Reads fill a DataTable from a stored procedure and either convert it with
' getLista or getFicha or map its rows by hand. Several list methods return Nothing instead of an
' empty list when the procedure yields no rows, so callers must check for it.
Option Explicit On

Imports Classes
Imports Transportes.Global.Common.TextFormat

Public Class Reunioes
    Inherits dalBase

    Private Shared MinhaInstancia As Reunioes
    Shared Function GetInstance() As Reunioes
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New Reunioes()
        End If
        Return MinhaInstancia
    End Function


    Public Sub Gravar(umaReuniao As Reuniao)

        Using cn As New SqlClient.SqlConnection(ConnectionString:=StringCnn)
            cn.Open()

            Using trn As SqlClient.SqlTransaction = cn.BeginTransaction()

                Using cm As SqlClient.SqlCommand = New SqlClient.SqlCommand("GravarReuniao", cn, trn)

                    cm.CommandType = CommandType.StoredProcedure
                    ' The meeting is sent as one serialized text value, and the procedure's scalar
                    ' result is stored in umaReuniao.Reuniao before Commit; an exception leaves
                    ' the transaction uncommitted, so disposing it rolls the work back.
                    cm.Parameters.AddWithValue("@umaReuniao", TextFormatHelper.SerializeObject(Of Reuniao)(umaReuniao))
                    umaReuniao.Reuniao = cm.ExecuteScalar()

                End Using

                trn.Commit()

            End Using
        End Using

    End Sub

    Public Sub Eliminar(Reuniao As Guid)

        Using cn As New SqlClient.SqlConnection(ConnectionString:=StringCnn)
            cn.Open()

            Using trn As SqlClient.SqlTransaction = cn.BeginTransaction()

                Using cm As SqlClient.SqlCommand = New SqlClient.SqlCommand("eliminarReuniao", cn, trn)

                    cm.CommandType = CommandType.StoredProcedure
                    ' The Guid alone identifies the meeting to delete, and the command runs in its
                    ' own transaction, committed right after it returns.
                    cm.Parameters.AddWithValue("@Reuniao", Reuniao)
                    cm.ExecuteNonQuery()

                End Using

                trn.Commit()

            End Using
        End Using
    End Sub

    Public Function Ficha(Reuniao As Guid) As Reuniao

        Dim resultado As Reuniao = Nothing

        Using dt As DataTable = New DataTable

            Using cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(ConnectionString:=StringCnn)

                cn.Open()

                Using da As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter("getReuniao", cn)

                    da.SelectCommand.CommandType = CommandType.StoredProcedure

                    da.SelectCommand.Parameters.AddWithValue("@Reuniao", Reuniao)

                    da.Fill(dt)

                End Using

            End Using

            resultado = getFicha(Of Reuniao)(dt)

            ' A meeting read back from the database is marked as not new; when no row matches,
            ' Nothing is returned and no flag is touched.
            If resultado IsNot Nothing Then
                resultado.Novo = False
            End If

        End Using

        Return resultado


    End Function

    Public Function Lista(Tipo As TiposEntidade?) As List(Of Entidade)

        Dim resultado As List(Of Entidade) = Nothing

        Using dt As DataTable = New DataTable

            Using cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(ConnectionString:=StringCnn)

                cn.Open()

                Using da As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter("getEntidades", cn)

                    da.SelectCommand.CommandType = CommandType.StoredProcedure

                    ' Tipo is nullable and is handed to NullValueDB before binding; the returned
                    ' list comes straight from getLista.
                    da.SelectCommand.Parameters.AddWithValue("@Tipo", NullValueDB(Tipo))

                    da.Fill(dt)

                End Using

            End Using

            resultado = getLista(Of Entidade)(dt)

        End Using

        Return resultado

    End Function

    Public Function TiposReuniao() As List(Of String)

        Dim resultado As List(Of String) = Nothing

        Using dt As DataTable = New DataTable

            Using cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(ConnectionString:=StringCnn)

                cn.Open()

                Using da As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter("getTiposReuniao", cn)

                    da.SelectCommand.CommandType = CommandType.StoredProcedure

                    da.Fill(dt)

                End Using

            End Using


            ' With no rows the method returns Nothing rather than an empty list. Otherwise each
            ' Tipo value is converted to a Char array and back to a String; x is typed Object
            ' because DataRowCollection is non-generic, so both the column read and the conversion
            ' are resolved at run time.
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then

                resultado = (From x In dt.Rows
                             Select New String(CType(x("Tipo"), Char()))).ToList()

            End If

        End Using

        Return resultado


    End Function

    Public Function MetodosReuniao() As List(Of String)

        Dim resultado As List(Of String) = Nothing

        Using dt As DataTable = New DataTable

            Using cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(ConnectionString:=StringCnn)

                cn.Open()

                Using da As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter("getMetodosReuniao", cn)

                    da.SelectCommand.CommandType = CommandType.StoredProcedure

                    da.Fill(dt)

                End Using

            End Using


            ' Same pattern as TiposReuniao over the Metodo column: no rows gives Nothing,
            ' otherwise one String per row, in table order.
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then

                resultado = (From x In dt.Rows
                             Select New String(CType(x("Metodo"), Char()))).ToList()

            End If

        End Using

        Return resultado


    End Function

    Public Function getComercialDiasReuniao(Comercial As Guid) As List(Of DiaReunioes)
        Dim resultado As List(Of DiaReunioes) = Nothing

        Using dt As DataTable = New DataTable

            Using cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(ConnectionString:=StringCnn)

                cn.Open()

                Using da As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter("getComercialDiasReuniao", cn)

                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Comercial", Comercial)

                    da.Fill(dt)

                End Using

            End Using


            ' No rows gives Nothing; otherwise each row becomes a DiaReunioes whose Dia and
            ' Reunioes values are read through the late-bound item call and converted implicitly
            ' to the types of those properties.
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then

                resultado = (From x In dt.Rows
                             Select New DiaReunioes() With {
                                 .Dia = x.item("Dia"),
                                 .Reunioes = x.item("Reunioes")
                             }).ToList()

            End If

        End Using

        Return resultado
    End Function

    Public Function getComercialDiaReunioes(Comercial As Guid, Dia As Date) As List(Of Reuniao)

        Using dt As DataTable = New DataTable

            Using cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(ConnectionString:=StringCnn)

                cn.Open()

                Using da As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter("getComercialDiaReunioes", cn)

                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Comercial", Comercial)
                    ' The Comercial Guid and the single Dia are both filters, and the list from
                    ' getLista is returned directly, before the Using block disposes the table.
                    da.SelectCommand.Parameters.AddWithValue("@Dia", Dia)

                    da.Fill(dt)

                End Using

            End Using

            Return getLista(Of Reuniao)(dt)

        End Using

    End Function

End Class
