Imports Transportes.Global
Imports Transportes.Global.Common.TextFormat

''' <summary>
''' Route data access. Each method calls one stored procedure, and rows are mapped through DALConn.
''' </summary>
Public Class Rotas
    Inherits dalBase

    ''' <summary>
    ''' Shared field that holds the one instance GetInstance hands out. It stays Nothing until the
    ''' first call to GetInstance.
    ''' </summary>
    Private Shared MinhaInstancia As Rotas

    Public Shared Function GetInstance() As DAL.Rotas
        ' The instance is created on the first call only, and every later call returns that same
        ' object.
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New Rotas
        End If
        Return MinhaInstancia
    End Function

    ''' <summary>
    ''' The route goes as one serialized text parameter. GravarRota has to read the format
    ''' TextFormatHelper.SerializeObject produces.
    ''' </summary>
    Public Sub Gravar(ByRef registo As Classes.Rota)
        ' Each call opens its own connection. The Using blocks dispose the command and connection
        ' even when the procedure call throws, so the explicit Close further down runs only when
        ' the call succeeds.
        Using Cn As New Data.SqlClient.SqlConnection(DALConn.StringCnn)
            Cn.Open()
            Using sql As New Data.SqlClient.SqlCommand("GravarRota", Cn)
                sql.CommandType = CommandType.StoredProcedure
                ' The whole route object becomes the single @umaRota value, so the stored
                ' procedure receives no separate columns to match against.
                sql.Parameters.AddWithValue("@umaRota", TextFormatHelper.SerializeObject(registo))
                sql.ExecuteNonQuery()
                Cn.Close()
            End Using
        End Using
    End Sub

    Public Sub Eliminar(Rota As String)
        Using Cn As New Data.SqlClient.SqlConnection(DALConn.StringCnn)
            Cn.Open()
            Using sql As New Data.SqlClient.SqlCommand("EliminarRota", Cn)
                sql.CommandType = CommandType.StoredProcedure
                ' AddWithValue takes the parameter type from the .NET String, so the route code is
                ' sent as Unicode text.
                sql.Parameters.AddWithValue("@Rota", Rota)
                sql.ExecuteNonQuery()
                Cn.Close()
            End Using
        End Using
    End Sub

    Public Function Lista(Tipo As Classes.RotaTipos) As List(Of Classes.Rota)

        Using DT As New DataTable
            Using Cn As New Data.SqlClient.SqlConnection(DALConn.StringCnn)
                Cn.Open()
                ' The connection is already open, so Fill uses it as it is and does not open or
                ' close it.
                Using Sq As New System.Data.SqlClient.SqlDataAdapter("getRotasTipo", Cn)
                    Sq.SelectCommand.CommandType = CommandType.StoredProcedure
                    ' AddWithValue infers the SQL type from the enum's underlying integer type, so
                    ' the procedure receives the numeric value of Tipo, not its name.
                    Sq.SelectCommand.Parameters.AddWithValue("@Tipo", Tipo)
                    ' Fill adds one DataTable row per result row. When no rows match, the table is
                    ' left empty.
                    Sq.Fill(DT)
                    Cn.Close()
                End Using
            End Using
            ' The rows are mapped after the connection is closed. This works because the
            ' DataTable's outer Using keeps it alive until this Return has built the list.
            Return DALConn.getLista(Of Classes.Rota)(DT, "")
        End Using
    End Function


    ''' <summary>
    ''' Filial passes through DALConn.NullValueDB. Tipo is sent the same way as in the
    ''' single-argument overload.
    ''' </summary>
    Public Function Lista(Tipo As Classes.RotaTipos, Filial As String) As List(Of Classes.Rota)

        Using DT As New DataTable
            Using Cn As New Data.SqlClient.SqlConnection(DALConn.StringCnn)
                Cn.Open()
                Using Sq As New System.Data.SqlClient.SqlDataAdapter("getRotasTipoFilial", Cn)
                    Sq.SelectCommand.CommandType = CommandType.StoredProcedure
                    Sq.SelectCommand.Parameters.AddWithValue("@Tipo", Tipo)
                    ' Filial goes through the same conversion before it reaches @Filial, while
                    ' Tipo is added unchanged.
                    Sq.SelectCommand.Parameters.AddWithValue("@Filial", DALConn.NullValueDB(Filial))
                    Sq.Fill(DT)
                    Cn.Close()
                End Using
            End Using
            Return DALConn.getLista(Of Classes.Rota)(DT, "")
        End Using
    End Function

    ''' <summary>
    ''' Returns every route, with no filter.
    ''' </summary>
    Public Function Lista() As List(Of Classes.Rota)

        Using DT As New DataTable
            Using Cn As New Data.SqlClient.SqlConnection(DALConn.StringCnn)
                Cn.Open()
                ' getRotas is called with no parameters, so the procedure alone decides which rows
                ' and columns come back.
                Using Sq As New System.Data.SqlClient.SqlDataAdapter("getRotas", Cn)
                    sq.SelectCommand.CommandType = CommandType.StoredProcedure
                    sq.Fill(DT)
                    Cn.Close()
                End Using
            End Using
            Return DALConn.getLista(Of Classes.Rota)(DT, "")
        End Using

    End Function

    ''' <summary>
    ''' Reads one route by its code. DALConn.getFicha builds the object.
    ''' </summary>
    Public Function Ficha(Rota As String) As Classes.Rota

        Using DT As New DataTable
            Using Cn As New Data.SqlClient.SqlConnection(DALConn.StringCnn)
                Cn.Open()
                Using Sq As New System.Data.SqlClient.SqlDataAdapter("getRota", Cn)
                    Sq.SelectCommand.CommandType = CommandType.StoredProcedure
                    Sq.SelectCommand.Parameters.AddWithValue("@Rota", Rota)
                    Sq.Fill(DT)
                    Cn.Close()
                End Using
            End Using
            ' Unlike the Lista methods, this builds a single Rota from the table through getFicha.
            Return DALConn.getFicha(Of Classes.Rota)(DT, "")
        End Using

    End Function

End Class
