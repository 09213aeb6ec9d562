' Records and queries the tracking history of cartas de porte through SQL Server stored
' procedures. Each method is self-contained: it opens its own SqlConnection from
' DALConn.StringCnn, runs exactly one stored procedure, and closes the connection, so no call
' order is needed among the methods. Write methods that take a list pack it into one XML string
' parameter, which the procedure is left to parse. Read methods fill a DataTable or DataSet and
' map the rows to typed objects with DALConn.getLista or DALConn.getFicha. The single-value
' lookups use ExecuteScalar and turn both "no row" and a database NULL into Nothing.
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices.Marshal
Imports Classes
Imports VistaDB
Imports VistaDB.DDA
Imports VistaDB.Provider
Imports System.Runtime.InteropServices
Imports System.Data.OleDb

Partial Public Class dalCartas_Porte
    Inherits dalBase

    ''' <summary>
    ''' Marks a batch of cartas de porte as invoiced in one round trip. An empty list does nothing.
    ''' A list that is Nothing throws when Count is read.
    ''' </summary>
    Public Sub RegistarFaturacao(ByVal Cartas_Porte As List(Of clsCartas_Porte))
        If Cartas_Porte.Count > 0 Then
            Using _tabela As New DataTable
                Using Conn As New SqlConnection(DALConn.StringCnn)
                    Conn.Open()
                    Using cmd As New SqlCommand("RegistarFaturacao", Conn)
                        cmd.CommandType = CommandType.StoredProcedure
                        With cmd.Parameters
                            ' Each carta contributes one carta_porte element holding its number
                            ' and series. For example, (123, "A") and (124, "B") give
                            ' "<cartas_porte><carta_porte><numero>123</numero><serie>A</serie></carta_porte><carta_porte><numero>124</numero><serie>B</serie></carta_porte></cartas_porte>".
                            ' The values are inserted as text, exactly as they are.
                            .AddWithValue("@Cartas_Porte", "<cartas_porte><carta_porte>" &
                                          String.Join("</carta_porte><carta_porte>",
                                                      (From Carta_Porte In Cartas_Porte
                                                       Select String.Format("<numero>{0}</numero><serie>{1}</serie>",
                                                                            Carta_Porte.Carta_Porte,
                                                                            Carta_Porte.Serie
                                                                           )
                                                      ).ToArray
                                                     ) &
                                          "</carta_porte></cartas_porte>")
                        End With

                        cmd.ExecuteNonQuery()
                    End Using
                    Conn.Close()
                End Using
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Registers an export for the given carta de porte IDs, using the same one-call XML pattern as
    ''' RegistarFaturacao. An empty list skips the database entirely.
    ''' </summary>
    Public Sub RegistarExportacao(ByVal IDs As List(Of String))
        If IDs.Count > 0 Then
            Using _tabela As New DataTable
                Using Conn As New SqlConnection(DALConn.StringCnn)
                    Conn.Open()
                    Using cmd As New SqlCommand("RegistarCartaPorteExportacao", Conn)
                        cmd.CommandType = CommandType.StoredProcedure
                        With cmd.Parameters
                            ' The IDs are joined as plain strings, so ["a1", "b2"] becomes
                            ' "<IDS><ID>a1</ID><ID>b2</ID></IDS>".
                            .AddWithValue("@IDs", "<IDS><ID>" & String.Join("</ID><ID>", IDs.ToArray()) & "</ID></IDS>")
                        End With

                        cmd.ExecuteNonQuery()
                    End Using
                    Conn.Close()
                End Using
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Registers the export pickup for the given IDs. This method has no Count guard, so an empty
    ''' list still runs the procedure, with "&lt;IDS&gt;&lt;ID&gt;&lt;/ID&gt;&lt;/IDS&gt;", which
    ''' holds a single empty ID element.
    ''' </summary>
    Public Sub RegistarRecolhaExportacao(ByVal IDs As List(Of String))
        Using _tabela As New DataTable
            Using Conn As New SqlConnection(DALConn.StringCnn)
                Conn.Open()
                Using cmd As New SqlCommand("RegistarCartaPorteRecolhaExportacao", Conn)
                    cmd.CommandType = CommandType.StoredProcedure
                    With cmd.Parameters
                        .AddWithValue("@IDs", "<IDS><ID>" & String.Join("</ID><ID>", IDs.ToArray()) & "</ID></IDS>")
                    End With

                    cmd.ExecuteNonQuery()
                End Using
                Conn.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Records one barcode scan together with the operator who made it. A null or empty barcode
    ''' returns silently without touching the database. Operador is sent as given, with no check.
    ''' </summary>
    Public Sub RegistarPicagem(ByVal BarCode As String, ByVal Operador As String)
        If Not String.IsNullOrEmpty(BarCode) Then
            Using _tabela As New DataTable
                Using Conn As New SqlConnection(DALConn.StringCnn)
                    Conn.Open()
                    Using cmd As New SqlCommand("RegistarPicagem", Conn)
                        cmd.CommandType = CommandType.StoredProcedure
                        With cmd.Parameters
                            ' Left keeps at most the first 70 characters. A 75-character barcode
                            ' is sent as its first 70 characters, and a 12-character one is sent
                            ' unchanged.
                            .AddWithValue("@Barcode", Left(BarCode, 70))
                            .AddWithValue("@Operador", Operador)
                        End With
                        cmd.ExecuteNonQuery()
                    End Using
                    Conn.Close()
                End Using
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Cancels the export of one carta de porte, identified by series and number. It does nothing,
    ''' and raises no error, unless Serie is non-empty and Carta_Porte is at least 1.
    ''' </summary>
    Public Sub AnularExportacao(ByVal Serie As String, ByVal Carta_Porte As Integer, ByVal Operador As String)
        If Not String.IsNullOrEmpty(Serie) AndAlso Carta_Porte > 0 Then
            Using _tabela As New DataTable
                Using Conn As New SqlConnection(DALConn.StringCnn)
                    Conn.Open()
                    Using cmd As New SqlCommand("Anular_Exportacao", Conn)
                        cmd.CommandType = CommandType.StoredProcedure
                        With cmd.Parameters
                            .AddWithValue("@Serie", Serie)
                            .AddWithValue("@Carta_Porte", Carta_Porte)
                            .AddWithValue("@Operador", Operador)
                        End With
                        cmd.ExecuteNonQuery()
                    End Using
                    Conn.Close()
                End Using
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Cancels the cash-on-delivery entry of one carta de porte. It uses the same Serie/Carta_Porte
    ''' guard as AnularExportacao, so invalid keys are ignored silently.
    ''' </summary>
    Public Sub AnularCartaPorteCOD(ByVal Serie As String, ByVal Carta_Porte As Integer, ByVal Operador As String)
        If Not String.IsNullOrEmpty(Serie) AndAlso Carta_Porte > 0 Then
            Using _tabela As New DataTable
                Using Conn As New SqlConnection(DALConn.StringCnn)
                    Conn.Open()
                    Using cmd As New SqlCommand("AnularCartaPorteCOD", Conn)
                        cmd.CommandType = CommandType.StoredProcedure
                        With cmd.Parameters
                            .AddWithValue("@Serie", Serie)
                            .AddWithValue("@Carta_Porte", Carta_Porte)
                            .AddWithValue("@Operador", Operador)
                        End With
                        cmd.ExecuteNonQuery()
                    End Using
                    Conn.Close()
                End Using
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Adds a cash-on-delivery amount to one carta de porte. Only the key is checked: a Valor of
    ''' zero or a negative Valor is passed to the procedure unchanged, as a Decimal parameter.
    ''' </summary>
    Public Sub AdicionarCartaPorteCOD(ByVal Serie As String, ByVal Carta_Porte As Integer, ByVal Valor As Decimal, ByVal Operador As String)
        If Not String.IsNullOrEmpty(Serie) AndAlso Carta_Porte > 0 Then
            Using _tabela As New DataTable
                Using Conn As New SqlConnection(DALConn.StringCnn)
                    Conn.Open()
                    Using cmd As New SqlCommand("AdicionarCartaPorteCOD", Conn)
                        cmd.CommandType = CommandType.StoredProcedure
                        With cmd.Parameters
                            .AddWithValue("@Serie", Serie)
                            .AddWithValue("@Carta_Porte", Carta_Porte)
                            .AddWithValue("@Valor", Valor)
                            .AddWithValue("@Operador", Operador)
                        End With
                        cmd.ExecuteNonQuery()
                    End Using
                    Conn.Close()
                End Using
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Returns the status history for a client's reference. The procedure's rows are mapped to
    ''' clsCP_Estados objects.
    ''' </summary>
    Public Function TrackingClienteReferencia(ByVal Cliente As String, ByVal Referencia As String) As List(Of clsCP_Estados)
        Using _Tabela As New DataTable
            Using Conn As New SqlConnection(DALConn.StringCnn)
                Conn.Open()
                Using da As New SqlDataAdapter("TrackingClienteReferencia", Conn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Cliente", Cliente)
                    da.SelectCommand.Parameters.AddWithValue("@Referencia", Referencia)
                    da.Fill(_Tabela)
                End Using
                Conn.Close()
            End Using
            ' The mapping runs inside the DataTable's Using block, so the rows are read before the
            ' table is disposed; the returned list is built from them and outlives the table.
            Return DALConn.getLista(Of clsCP_Estados)(_Tabela, "")
        End Using
    End Function

    ''' <summary>
    ''' Same pattern as TrackingClienteReferencia, but it looks up the history by client and AWB.
    ''' </summary>
    Public Function TrackingClienteAWB(ByVal Cliente As String, ByVal AWB As String) As List(Of clsCP_Estados)
        Using _Tabela As New DataTable
            Using Conn As New SqlConnection(DALConn.StringCnn)
                Conn.Open()
                Using da As New SqlDataAdapter("TrackingClienteAWB", Conn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Cliente", Cliente)
                    da.SelectCommand.Parameters.AddWithValue("@AWB", AWB)
                    da.Fill(_Tabela)
                End Using
                Conn.Close()
            End Using
            Return DALConn.getLista(Of clsCP_Estados)(_Tabela, "")
        End Using
    End Function


    ''' <summary>
    ''' Same pattern, but it looks up by AWB plus postal code.
    ''' </summary>
    Public Function TrackingAWBCodigoPostal(ByVal AWB As String, ByVal CodigoPostal As String) As List(Of clsCP_Estados)
        Using _Tabela As New DataTable
            Using Conn As New SqlConnection(DALConn.StringCnn)
                Conn.Open()
                Using da As New SqlDataAdapter("TrackingAWBCodigoPostal", Conn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@AWB", AWB)
                    da.SelectCommand.Parameters.AddWithValue("@CodigoPostal", CodigoPostal)
                    da.Fill(_Tabela)
                End Using
                Conn.Close()
            End Using
            Return DALConn.getLista(Of clsCP_Estados)(_Tabela, "")
        End Using
    End Function

    ''' <summary>
    ''' Fills a DataSet because TrackingAWB2 is expected to return two result sets: the carta header
    ''' first, then its status rows. Each of the four filters goes through DALConn.NullValueDB
    ''' before it is sent.
    ''' </summary>
    Public Function TrackingAWB(ByVal CP As String, ByVal CodigoPostal As String, ByVal Referencia As String, ByVal Cliente As String) As TrackingCartaPorte
        Using _Tabela As New DataSet
            Using Conn As New SqlConnection(DALConn.StringCnn)
                Conn.Open()
                Using da As New SqlDataAdapter("TrackingAWB2", Conn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@CP", DALConn.NullValueDB(CP))
                    da.SelectCommand.Parameters.AddWithValue("@CodigoPostal", DALConn.NullValueDB(CodigoPostal))
                    da.SelectCommand.Parameters.AddWithValue("@Referencia", DALConn.NullValueDB(Referencia))
                    da.SelectCommand.Parameters.AddWithValue("@Cliente", DALConn.NullValueDB(Cliente))
                    da.Fill(_Tabela)
                End Using
                Conn.Close()
            End Using
            Dim Tracking As TrackingCartaPorte = Nothing
            ' Only the first table supplies the header object.
            Tracking = DALConn.getFicha(Of TrackingCartaPorte)(_Tabela.Tables(0), "")
            ' Status rows are attached only when a header was found. If no header is found, the
            ' method returns Nothing and the second table is not read.
            If Tracking IsNot Nothing Then
                Tracking.Estados = DALConn.getLista(Of clsCP_Estados)(_Tabela.Tables(1), "")
            End If
            Return Tracking
        End Using
    End Function

    ''' <summary>
    ''' This overload takes only an AWB and calls a different procedure from the four-filter
    ''' overload. It returns just the status list, with no header object.
    ''' </summary>
    Public Function TrackingAWB(ByVal AWB As String) As List(Of clsCP_Estados)
        Using _Tabela As New DataTable
            Using Conn As New SqlConnection(DALConn.StringCnn)
                Conn.Open()
                Using da As New SqlDataAdapter("TrackingAWB", Conn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@AWB", AWB)
                    da.Fill(_Tabela)
                End Using
                Conn.Close()
            End Using
            Return DALConn.getLista(Of clsCP_Estados)(_Tabela, "")
        End Using
    End Function


    ''' <summary>
    ''' Same list pattern as the other tracking lookups, keyed by AWB and reference.
    ''' </summary>
    Public Function TrackingAWBReferencia(ByVal AWB As String, ByVal Referencia As String) As List(Of clsCP_Estados)
        Using _Tabela As New DataTable
            Using Conn As New SqlConnection(DALConn.StringCnn)
                Conn.Open()
                Using da As New SqlDataAdapter("TrackingAWBReferencia", Conn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@AWB", AWB)
                    da.SelectCommand.Parameters.AddWithValue("@Referencia", Referencia)
                    da.Fill(_Tabela)
                End Using
                Conn.Close()
            End Using
            Return DALConn.getLista(Of clsCP_Estados)(_Tabela, "")
        End Using
    End Function

    ''' <summary>
    ''' Lists the cartas de porte that are still pending notification for one client. The result
    ''' starts as Nothing and is replaced by the mapped list once the table is filled.
    ''' </summary>
    Public Function ListaPorNotificar(ByVal cliente As String) As List(Of NotificacaoTracking)
        Dim lista As List(Of NotificacaoTracking) = Nothing
        Using _Tabela As New DataTable
            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using da As New SqlDataAdapter("getCartasPortePorNotificarCliente", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Cliente", cliente)
                    da.Fill(_Tabela)
                    cnn.Close()
                End Using
            End Using

            If Not _Tabela Is Nothing Then lista = DALConn.getLista(Of NotificacaoTracking)(_Tabela, "")

        End Using

        Return lista
    End Function

    ''' <summary>
    ''' Marks cartas de porte as notified, one XML element per Guid. A list that is Nothing or empty
    ''' skips the call.
    ''' </summary>
    Public Sub RegistarNotificacao(ByVal AWBs As List(Of Guid))
        If Not AWBs Is Nothing AndAlso AWBs.Count > 0 Then
            Using _tabela As New DataTable
                Using Conn As New SqlConnection(DALConn.StringCnn)
                    Conn.Open()
                    Using cmd As New SqlCommand("RegistarNotificacaoCartasPorte", Conn)
                        cmd.CommandType = CommandType.StoredProcedure
                        With cmd.Parameters
                            ' String.Join writes each Guid in its default string form, so two
                            ' Guids give
                            ' "<Carta_Porte>g1</Carta_Porte><Carta_Porte>g2</Carta_Porte>" inside
                            ' the Cartas_Porte root, where g1 and g2 are those strings.
                            .AddWithValue("@Cartas_Porte", "<Cartas_Porte><Carta_Porte>" & String.Join("</Carta_Porte><Carta_Porte>", AWBs.ToArray()) & "</Carta_Porte></Cartas_Porte>")
                        End With

                        cmd.ExecuteNonQuery()
                        Conn.Close()
                    End Using
                End Using
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Returns the raw DataTable instead of mapped objects. The table is not wrapped in Using, so
    ''' the caller owns it. An empty list returns Nothing, and a list that is Nothing throws on
    ''' Count.
    ''' </summary>
    Public Function Ver_Cartas_Porte_Guia(ByVal IDs As List(Of String)) As DataTable
        If IDs.Count > 0 Then
            ' The XML is built before the connection opens. For example, ["10", "11"] becomes
            ' "<CartasPorte><CartaPorte>10</CartaPorte><CartaPorte>11</CartaPorte></CartasPorte>".
            Dim sids As String = "<CartasPorte><CartaPorte>" & String.Join("</CartaPorte><CartaPorte>", IDs.ToArray()) & "</CartaPorte></CartasPorte>"
            Dim _tabela As New DataTable
            Using Conn As New SqlConnection(DALConn.StringCnn)
                Conn.Open()
                Using da As New SqlDataAdapter("Ver_Cartas_Porte_Guia", Conn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@CartasPorte", sids)
                    da.Fill(_tabela)
                    Conn.Close()
                End Using
            End Using
            Return _tabela
        Else
            Return Nothing
        End If
    End Function

    Public Function getEstafetaEntregas(ByVal Estafeta As String) As DataTable
        Dim _Tabela As New DataTable
        Using cnn As New SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using da As New SqlDataAdapter("getEstafetaEntregasTodasDia", cnn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.Parameters.AddWithValue("@Estafeta", Estafeta)
                da.Fill(_Tabela)
                cnn.Close()
            End Using
        End Using
        Return _Tabela
    End Function

    ''' <summary>
    ''' Returns a courier's deliveries for the given date as a raw DataTable that the caller owns.
    ''' </summary>
    Public Function getEstafetaEntregasTodasDia(ByVal Estafeta As String, ByVal Data As Date) As DataTable
        Dim _Tabela As New DataTable
        Using cnn As New SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using da As New SqlDataAdapter("getEstafetaEntregasTodasDia", cnn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.Parameters.AddWithValue("@Estafeta", Estafeta)
                da.SelectCommand.Parameters.AddWithValue("@Data", Data)
                da.Fill(_Tabela)
                cnn.Close()
            End Using
        End Using
        Return _Tabela
    End Function

    ''' <summary>
    ''' Looks up the current state of each listed carta de porte. A list that is Nothing or empty
    ''' returns Nothing without querying.
    ''' </summary>
    Public Function verificaCartasPorteEstado(ByVal CartasPorte As List(Of String)) As List(Of CartaPorteEstado)
        If Not CartasPorte Is Nothing AndAlso CartasPorte.Count > 0 Then
            Dim _Tabela As New DataTable
            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using da As New SqlDataAdapter("verificaCartasPorteEstado", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    ' The element names here are upper case, for example
                    ' "<CARTAS_PORTE><CARTA_PORTE>X</CARTA_PORTE></CARTAS_PORTE>" for a single
                    ' "X".
                    da.SelectCommand.Parameters.AddWithValue("@Cartas_Porte", "<CARTAS_PORTE><CARTA_PORTE>" & String.Join("</CARTA_PORTE><CARTA_PORTE>", CartasPorte.ToArray()) & "</CARTA_PORTE></CARTAS_PORTE>")
                    da.Fill(_Tabela)
                    cnn.Close()
                End Using
            End Using
            Return DALConn.getLista(Of CartaPorteEstado)(_Tabela, "")
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds the pickup report for one day from four result sets, read by position. Table 0 holds
    ''' the collected cartas, table 1 their packages, table 2 the invalid scans, and table 3 the
    ''' errors. The returned object always exists, even when the lists are empty.
    ''' </summary>
    Public Function getCartasPorteRecolhidas(ByVal Dia As Date) As RegistoPicagens
        Dim retorno As New RegistoPicagens
        Using _tabela As New DataSet
            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using da As New SqlDataAdapter("getCartasPorteRecolhidas", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Dia", Dia)
                    da.Fill(_tabela)
                End Using
                cnn.Close()
            End Using

            If Not _tabela Is Nothing Then
                retorno.CartasPorte = DALConn.getLista(Of CartaPorteRecolhida)(_tabela.Tables(0), "")
                If Not retorno Is Nothing Then
                    Dim cps As List(Of CartaPorteRecolhidaPacote)
                    cps = DALConn.getLista(Of CartaPorteRecolhidaPacote)(_tabela.Tables(1), "")
                    If Not cps Is Nothing Then
                        ' Packages are linked to their carta in memory rather than by the
                        ' procedure.
                        retorno.CartasPorte.ForEach(
                            Sub(x)
                                ' A carta gets every package row whose ID equals its own ID. For
                                ' example, if three package rows carry ID X, the carta with ID X
                                ' gets those three, and a carta with no match gets an empty list.
                                x.Pacotes = (From cp In cps Where cp.ID = x.ID Select cp).ToList
                            End Sub)
                    End If
                    ' Invalid scans are stored as a flat list and are not attached to any carta.
                    retorno.Invalidas = DALConn.getLista(Of PicagemInvalida)(_tabela.Tables(2), "")
                    retorno.Erros = DALConn.getLista(Of CartaPorteRecolhidaErros)(_tabela.Tables(3), "")
                    If Not retorno.Erros Is Nothing Then
                        ' Errors are kept both as the flat list in retorno.Erros and as per-carta
                        ' subsets.
                        retorno.CartasPorte.ForEach(
                            Sub(x)
                                ' Errors are matched on both number and series, so carta 500 in
                                ' series A does not receive errors recorded for carta 500 in
                                ' series B.
                                x.Erros = (From erro In retorno.Erros Where erro.Carta_Porte = x.Carta_Porte AndAlso erro.Serie = x.Serie Select erro).ToList
                            End Sub)
                    End If
                End If
            End If
        End Using
        Return retorno
    End Function

    ''' <summary>
    ''' Takes no parameters and returns every account row the procedure yields, mapped to
    ''' clsContaTerceiros.
    ''' </summary>
    Public Function getContasUPS() As List(Of clsContaTerceiros)
        Using _Tabela As New DataTable
            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using da As New SqlDataAdapter("getContasUPS", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.Fill(_Tabela)
                End Using
            End Using
            If Not _Tabela Is Nothing Then
                Return DALConn.getLista(Of clsContaTerceiros)(_Tabela, "")
            End If
        End Using
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the status updates for a client from the given date, in the same nullable-list
    ''' pattern as ListaPorNotificar.
    ''' </summary>
    Public Function ListaAtualizacaoEstados(ByVal cliente As String, ByVal Data As Date) As List(Of clsCP_Estados)
        Dim lista As List(Of clsCP_Estados) = Nothing
        Using _Tabela As New DataTable
            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using da As New SqlDataAdapter("getListaAtualizacaoEstados", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Cliente", cliente)
                    da.SelectCommand.Parameters.AddWithValue("@Data", Data)
                    da.Fill(_Tabela)
                    cnn.Close()
                End Using
            End Using

            If Not _Tabela Is Nothing Then lista = DALConn.getLista(Of clsCP_Estados)(_Tabela, "")

        End Using

        Return lista
    End Function

    ''' <summary>
    ''' Returns ItemURL entries for a client from the given date, taken from
    ''' getListaAtualizacaoDACs.
    ''' </summary>
    Public Function ListaAtualizacaoDACs(ByVal cliente As String, ByVal Data As Date) As List(Of ItemURL)
        Dim lista As List(Of ItemURL) = Nothing
        Using _Tabela As New DataTable
            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using da As New SqlDataAdapter("getListaAtualizacaoDACs", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Cliente", cliente)
                    da.SelectCommand.Parameters.AddWithValue("@Data", Data)
                    da.Fill(_Tabela)
                    cnn.Close()
                End Using
            End Using

            If Not _Tabela Is Nothing Then lista = DALConn.getLista(Of ItemURL)(_Tabela, "")

        End Using

        Return lista
    End Function

    ''' <summary>
    ''' Returns ItemURL entries for a client from the given date, taken from
    ''' getListaAtualizacaoPODs.
    ''' </summary>
    Public Function ListaAtualizacaoPODs(ByVal cliente As String, ByVal Data As Date) As List(Of ItemURL)
        Dim lista As List(Of ItemURL) = Nothing
        Using _Tabela As New DataTable
            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using da As New SqlDataAdapter("getListaAtualizacaoPODs", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Cliente", cliente)
                    da.SelectCommand.Parameters.AddWithValue("@Data", Data)
                    da.Fill(_Tabela)
                    cnn.Close()
                End Using
            End Using

            If Not _Tabela Is Nothing Then lista = DALConn.getLista(Of ItemURL)(_Tabela, "")

        End Using

        Return lista
    End Function

    ''' <summary>
    ''' Resolves a package code to its carta de porte with a single-value query. ExecuteScalar reads
    ''' the first column of the first row.
    ''' </summary>
    Public Function getCartaPorteFromPacote(ByVal CartaPorte As String) As String
        Dim ret As Object
        Using _tabela As New DataTable
            Using COnn As New SqlConnection(DALConn.StringCnn)
                COnn.Open()
                Using cmd As New SqlCommand("getCartaPorteFromPacote", COnn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@CartaPorte", CartaPorte)
                    ret = cmd.ExecuteScalar()
                    COnn.Close()
                End Using
            End Using
        End Using
        ' If no row comes back, ExecuteScalar gives Nothing; a NULL value gives DBNull.Value. Both
        ' cases return Nothing, and any other value is returned as its ToString.
        Return If(Not ret Is DBNull.Value AndAlso Not ret Is Nothing, ret.ToString, Nothing)
    End Function

    ''' <summary>
    ''' Runs getServicoFromPacote with the given code and returns its first value as a string, or
    ''' Nothing.
    ''' </summary>
    Public Function getServicoFromAWB(ByVal CartaPorte As String) As String
        Dim ret As Object
        Using _tabela As New DataTable
            Using COnn As New SqlConnection(DALConn.StringCnn)
                COnn.Open()
                Using cmd As New SqlCommand("getServicoFromPacote", COnn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@CartaPorte", CartaPorte)
                    ret = cmd.ExecuteScalar()
                    COnn.Close()
                End Using
            End Using
        End Using
        Return If(Not ret Is DBNull.Value AndAlso Not ret Is Nothing, ret.ToString, Nothing)
    End Function

    ''' <summary>
    ''' Looks up a carta de porte ID scoped to one client. The null handling matches
    ''' getCartaPorteFromPacote.
    ''' </summary>
    Public Function getCartaPorteID(ByVal cliente As String, ByVal CartaPorte As String) As String
        Dim ret As Object
        Using _tabela As New DataTable
            Using COnn As New SqlConnection(DALConn.StringCnn)
                COnn.Open()
                Using cmd As New SqlCommand("getCartaPorteID", COnn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@Cliente", cliente)
                    cmd.Parameters.AddWithValue("@CartaPorte", CartaPorte)
                    ret = cmd.ExecuteScalar()
                    COnn.Close()
                End Using
            End Using
        End Using
        Return If(Not ret Is DBNull.Value AndAlso Not ret Is Nothing, ret.ToString, Nothing)
    End Function

    ''' <summary>
    ''' Unlike the string lookups, this returns a Guid. The result is unboxed directly, so a
    ''' non-Guid value from the procedure would fail the cast.
    ''' </summary>
    Public Function getCartaPorte_ID(ByVal CartaPorte As String) As Guid
        Dim ret As Object
        Using _tabela As New DataTable
            Using Conn As New SqlConnection(DALConn.StringCnn)
                Conn.Open()
                Using cmd As New SqlCommand("getCartaPorte_ID", Conn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@CartaPorte", CartaPorte)
                    ret = cmd.ExecuteScalar()
                    Conn.Close()
                End Using
            End Using
        End Using
        ' When there is no row or the value is NULL, CType of Nothing yields the Guid type's
        ' default value instead of throwing.
        Return CType(If(Not ret Is DBNull.Value AndAlso Not ret Is Nothing, ret, Nothing), Guid)
    End Function

    ''' <summary>
    ''' This method has no declared return type, so it returns Object: either the fuel-rate value as
    ''' a string, or Nothing.
    ''' </summary>
    Function Ver_Taxa_Combustivel_AWB(ByVal CartaPorte As String)
        Dim retorno
        Using _tabela As New DataTable
            Using COnn As New SqlConnection(DALConn.StringCnn)
                COnn.Open()
                Using cmd As New SqlCommand("getTaxaCombustivelAWB", COnn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@CartaPorte", CartaPorte)
                    retorno = cmd.ExecuteScalar()
                    COnn.Close()
                End Using
            End Using
        End Using
        Return If(Not retorno Is DBNull.Value AndAlso Not retorno Is Nothing, retorno.ToString, Nothing)
    End Function

    ''' <summary>
    ''' Returns the branch value for a carta de porte as a string typed as Object, or Nothing when
    ''' there is no row or the value is NULL.
    ''' </summary>
    Public Function Ver_Filial_AWB(ByVal CartaPorte As String)
        Dim retorno
        Using _tabela As New DataTable
            Using COnn As New SqlConnection(DALConn.StringCnn)
                COnn.Open()
                Using cmd As New SqlCommand("getCartaPorteFilialFema", COnn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@CartaPorte", CartaPorte)
                    retorno = cmd.ExecuteScalar()
                    COnn.Close()
                End Using
            End Using
        End Using
        Return If(Not retorno Is DBNull.Value AndAlso Not retorno Is Nothing, retorno.ToString, Nothing)
    End Function


End Class
