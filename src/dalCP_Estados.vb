' Reads and writes the status records of a Carta_Porte and Serie through stored procedures,
' turning result rows into clsCP_Estados or NotificacaoEstado objects. Most methods use the shared
' DALConn.defaultDB, which exists only after DALConn.StringCnn has been read or set.
' ListaPorNotificar, the two-argument Tracking, RegistarNotificacao and Ver_Estados_ID open their
' own SqlConnection from StringCnn instead. Callers normally reach the class through GetInstance,
' which hands out one shared instance.
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports Classes
Imports Transportes.Global.TextFormat


Public Class dalCP_Estados
    Inherits dalBase

    Private Shared MinhaInstancia As dalCP_Estados

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Creates the instance on the first call and returns that same object afterwards. The public
    ''' constructor still allows separate instances to be made.
    ''' </summary>
    Public Shared Function GetInstance() As dalCP_Estados
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New dalCP_Estados()
        End If

        Return dalCP_Estados.MinhaInstancia
    End Function

#Region "Insert-Update-Delete"

    ''' <summary>
    ''' String fields go through NullValueDB, so a Nothing or empty Serie, Estado or Observacoes is
    ''' stored as NULL. Carta_Porte and Data are passed as they are.
    ''' </summary>
    Public Sub Inserir(umCP_Estado As clsCP_Estados)
        Using command As DbCommand = DALConn.defaultDB.GetStoredProcCommand("Inserir_CP_Estado")
            DALConn.defaultDB.AddInParameter(command, "Carta_Porte", DbType.Int32, umCP_Estado.Carta_Porte)
            DALConn.defaultDB.AddInParameter(command, "Serie", DbType.String, DALConn.NullValueDB(umCP_Estado.Serie))
            DALConn.defaultDB.AddInParameter(command, "Estado", DbType.String, DALConn.NullValueDB(umCP_Estado.Estado))
            DALConn.defaultDB.AddInParameter(command, "observacoes", DbType.String, DALConn.NullValueDB(umCP_Estado.Observacoes))
            DALConn.defaultDB.AddInParameter(command, "data", DbType.DateTime, umCP_Estado.Data)
            DALConn.defaultDB.ExecuteNonQuery(command)
        End Using
    End Sub
    ''' <summary>
    ''' The record is identified by Carta_Porte, Serie, Estado and data, and Operador is sent
    ''' alongside. All values are passed without DBNull conversion.
    ''' </summary>
    Public Sub Eliminar(Carta_Porte As Integer, Serie As String, Estado As String, data As Date, Operador As String)
        Using command As DbCommand = DALConn.defaultDB.GetStoredProcCommand("Eliminar_CP_Estado")
            DALConn.defaultDB.AddInParameter(command, "Carta_Porte", DbType.Int32, Carta_Porte)
            DALConn.defaultDB.AddInParameter(command, "Serie", DbType.String, Serie)
            DALConn.defaultDB.AddInParameter(command, "Estado", DbType.String, Estado)
            DALConn.defaultDB.AddInParameter(command, "data", DbType.DateTime, data)
            DALConn.defaultDB.AddInParameter(command, "Operador", DbType.String, Operador)
            DALConn.defaultDB.ExecuteNonQuery(command)
        End Using
    End Sub

    ''' <summary>
    ''' Fills a DataTable from getEstadosPorNotificarCliente for one client and maps each row with
    ''' DALConn.getLista. Only columns whose names and runtime types match NotificacaoEstado
    ''' properties are copied. The list is fully built before the Using block disposes the table.
    ''' </summary>
    Public Function ListaPorNotificar(cliente As String) As List(Of NotificacaoEstado)
        Dim dados As DataTable = Nothing
        Using dt As New DataTable
            Using cn As New SqlConnection(DALConn.StringCnn)
                cn.Open()
                Using da As New SqlDataAdapter("getEstadosPorNotificarCliente", cn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Cliente", cliente)
                    da.Fill(dt)
                    cn.Close()
                End Using
            End Using

            If dt IsNot Nothing Then
                dados = dt
            End If

            Return DALConn.getLista(Of NotificacaoEstado)(dados)
        End Using
    End Function

    ''' <summary>
    ''' Sends the same parameters as Inserir, with the same NULL handling, to Alterar_CP_Estado.
    ''' </summary>
    Public Sub Alterar(umCP_Estado As clsCP_Estados)
        Using command As DbCommand = DALConn.defaultDB.GetStoredProcCommand("Alterar_CP_Estado")
            DALConn.defaultDB.AddInParameter(command, "Carta_Porte", DbType.Int32, umCP_Estado.Carta_Porte)
            DALConn.defaultDB.AddInParameter(command, "Serie", DbType.String, DALConn.NullValueDB(umCP_Estado.Serie))
            DALConn.defaultDB.AddInParameter(command, "Estado", DbType.String, DALConn.NullValueDB(umCP_Estado.Estado))
            DALConn.defaultDB.AddInParameter(command, "observacoes", DbType.String, DALConn.NullValueDB(umCP_Estado.Observacoes))
            DALConn.defaultDB.AddInParameter(command, "data", DbType.DateTime, umCP_Estado.Data)
            DALConn.defaultDB.ExecuteNonQuery(command)
        End Using
    End Sub
#End Region

#Region "Listas"

    ''' <summary>
    ''' Returns every status row for one Carta_Porte and Serie. It reads Plataforma and Operador but
    ''' not observacoes. An empty result gives an empty list, not Nothing.
    ''' </summary>
    Public Function Lista(Carta_Porte As Integer, Serie As String) As List(Of clsCP_Estados)
        Dim listaCP_Estados As New List(Of clsCP_Estados)
        Using command As DbCommand = DALConn.defaultDB.GetStoredProcCommand("ver_Carta_Porte_Estados")
            DALConn.defaultDB.AddInParameter(command, "Carta_Porte", DbType.Int32, Carta_Porte)
            DALConn.defaultDB.AddInParameter(command, "Serie", DbType.String, Serie)

            Using dr As IDataReader = DALConn.defaultDB.ExecuteReader(command)
                If dr IsNot Nothing Then
                    Dim umCP_Estado As New clsCP_Estados
                    While dr.Read()
                        ' IIf evaluates both branches and returns Object. For a DBNull cell,
                        ' Nothing is assigned, which becomes the type's default value if the
                        ' property is a value type.
                        umCP_Estado.Carta_Porte = IIf(dr("Carta_Porte") Is DBNull.Value, Nothing, dr("Carta_Porte"))
                        umCP_Estado.Serie = IIf(dr("Serie") Is DBNull.Value, Nothing, dr("Serie"))
                        umCP_Estado.Estado = IIf(dr("Estado") Is DBNull.Value, Nothing, dr("Estado"))
                        umCP_Estado.Plataforma = IIf(dr("Plataforma") Is DBNull.Value, Nothing, dr("Plataforma"))
                        umCP_Estado.Data = IIf(dr("data") Is DBNull.Value, Nothing, dr("data"))
                        umCP_Estado.Operador = IIf(dr("Operador") Is DBNull.Value, Nothing, dr("Operador"))

                        listaCP_Estados.Add(umCP_Estado)
                        ' A fresh object is needed after each Add. Without it, every list entry
                        ' would refer to the one instance and show the last row's values.
                        umCP_Estado = New clsCP_Estados()
                    End While
                End If
            End Using
        End Using

        Return listaCP_Estados
    End Function

    ''' <summary>
    ''' Works like Lista but also passes the Validacao string to the procedure, and reads
    ''' observacoes instead of Plataforma and Operador.
    ''' </summary>
    Public Function Tracking(Carta_Porte As Integer, Serie As String, Validacao As String) As List(Of clsCP_Estados)
        Dim listaCP_Estados As New List(Of clsCP_Estados)
        Using command As DbCommand = DALConn.defaultDB.GetStoredProcCommand("ver_Carta_Porte_Estados_Validacao")
            DALConn.defaultDB.AddInParameter(command, "Carta_Porte", DbType.Int32, Carta_Porte)
            DALConn.defaultDB.AddInParameter(command, "Serie", DbType.String, Serie)
            DALConn.defaultDB.AddInParameter(command, "Validacao", DbType.String, Validacao)

            Using dr As IDataReader = DALConn.defaultDB.ExecuteReader(command)
                If dr IsNot Nothing Then
                    Dim umCP_Estado As New clsCP_Estados
                    While dr.Read()
                        umCP_Estado.Carta_Porte = IIf(dr("Carta_Porte") Is DBNull.Value, Nothing, dr("Carta_Porte"))
                        umCP_Estado.Serie = IIf(dr("Serie") Is DBNull.Value, Nothing, dr("Serie"))
                        umCP_Estado.Estado = IIf(dr("Estado") Is DBNull.Value, Nothing, dr("Estado"))
                        umCP_Estado.Observacoes = IIf(dr("observacoes") Is DBNull.Value, Nothing, dr("observacoes"))
                        umCP_Estado.Data = IIf(dr("data") Is DBNull.Value, Nothing, dr("data"))

                        listaCP_Estados.Add(umCP_Estado)
                        umCP_Estado = New clsCP_Estados()
                    End While
                End If
            End Using
        End Using

        Return listaCP_Estados
    End Function

    ''' <summary>
    ''' This variant is keyed by client. Carta_Porte arrives as a string, and both values go to
    ''' ver_Carta_Porte_Estados_Cliente through a SqlDataAdapter on a connection opened from
    ''' StringCnn.
    ''' </summary>
    Public Function Tracking(Carta_Porte As String, Cliente As String) As List(Of clsCP_Estados)
        Dim listaCP_Estados As New List(Of clsCP_Estados)
        Dim dados As DataTable = Nothing
        Using dt As New DataTable
            Using cn As New SqlConnection(DALConn.StringCnn)
                cn.Open()
                Using da As New SqlDataAdapter("ver_Carta_Porte_Estados_Cliente", cn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Cliente", Cliente)
                    da.SelectCommand.Parameters.AddWithValue("@CartaPOrte", Carta_Porte)
                    da.Fill(dt)
                End Using
            End Using

            If dt IsNot Nothing Then
                Dim umCP_Estado As New clsCP_Estados

                For Each dw As DataRow In dt.Rows
                    ' Each row gets its own new object, so the instance created before the loop is
                    ' never added to the list.
                    umCP_Estado = New clsCP_Estados()
                    umCP_Estado.Carta_Porte = IIf(dw("Carta_Porte") Is DBNull.Value, Nothing, dw("Carta_Porte"))
                    umCP_Estado.Serie = IIf(dw("Serie") Is DBNull.Value, Nothing, dw("Serie"))
                    umCP_Estado.Estado = IIf(dw("Estado") Is DBNull.Value, Nothing, dw("Estado"))
                    umCP_Estado.Observacoes = IIf(dw("observacoes") Is DBNull.Value, Nothing, dw("observacoes"))
                    umCP_Estado.Data = IIf(dw("data") Is DBNull.Value, Nothing, dw("data"))

                    listaCP_Estados.Add(umCP_Estado)
                Next
            End If
        End Using

        Return listaCP_Estados
    End Function


#End Region

    ''' <summary>
    ''' Looks up one status by its full key and maps only the first row read. When nothing matches,
    ''' the result is Nothing.
    ''' </summary>
    Public Function Ficha(Carta_Porte As Integer, Serie As String, Estado As String, data As Date) As clsCP_Estados
        Dim umCP_Estado As clsCP_Estados = Nothing
        Using command As DbCommand = DALConn.defaultDB.GetStoredProcCommand("ver_CP_Estado")
            DALConn.defaultDB.AddInParameter(command, "Carta_Porte", DbType.Int32, Carta_Porte)
            DALConn.defaultDB.AddInParameter(command, "Serie", DbType.String, Serie)
            DALConn.defaultDB.AddInParameter(command, "Estado", DbType.String, Estado)
            DALConn.defaultDB.AddInParameter(command, "data", DbType.DateTime, data)

            Using dr As IDataReader = DALConn.defaultDB.ExecuteReader(command)
                If dr IsNot Nothing Then
                    If dr.Read Then
                        umCP_Estado = New clsCP_Estados
                        umCP_Estado.Carta_Porte = IIf(dr("Carta_Porte") Is DBNull.Value, Nothing, dr("Carta_Porte"))
                        umCP_Estado.Serie = IIf(dr("Serie") Is DBNull.Value, Nothing, dr("Serie"))
                        umCP_Estado.Estado = IIf(dr("Estado") Is DBNull.Value, Nothing, dr("Estado"))
                        umCP_Estado.Observacoes = IIf(dr("observacoes") Is DBNull.Value, Nothing, dr("observacoes"))
                        umCP_Estado.Data = IIf(dr("data") Is DBNull.Value, Nothing, dr("data"))
                    End If
                End If
            End Using
        End Using

        Return umCP_Estado
    End Function

    ''' <summary>
    ''' Does nothing for Nothing or an empty list. Otherwise all ids are sent in a single XML string
    ''' parameter.
    ''' </summary>
    Public Sub RegistarNotificacao(Estados As List(Of Long))
        If Estados IsNot Nothing AndAlso Estados.Count > 0 Then
            Using DTRecibos As New DataTable
                Using cn As New SqlConnection(DALConn.StringCnn)
                    cn.Open()
                    Using cmm As New SqlCommand("RegistarNotificacaoEstado", cn)
                        cmm.CommandType = CommandType.StoredProcedure
                        ' For ids 5 and 9, the joined value is
                        ' <Estados><Estado>5</Estado><Estado>9</Estado></Estados>.
                        cmm.Parameters.AddWithValue("@Estados", "<Estados><Estado>" & String.Join("</Estado><Estado>", Estados.ToArray()) & "</Estado></Estados>")
                        cmm.ExecuteNonQuery()
                        cn.Close()
                    End Using
                End Using
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Returns the raw DataTable from ver_Carta_Porte_Estados_ID without mapping it. ID must be a
    ''' GUID string, because New Guid throws on text it cannot parse.
    ''' </summary>
    Public Function Ver_Estados_ID(ID As String) As DataTable
        Dim dr As New DataTable
        Using cn As New SqlConnection(DALConn.StringCnn)
            cn.Open()
            Using da As New SqlDataAdapter("ver_Carta_Porte_Estados_ID", cn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.Parameters.AddWithValue("@ID", New Guid(ID))
                da.Fill(dr)
                cn.Close()
            End Using
        End Using

        Return dr
    End Function
End Class
