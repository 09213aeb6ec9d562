' Data-access methods for carta porte extras, billing alerts, volume audits, deliveries, digital
' PODs and tracking numbers. Each method calls one SQL Server stored procedure through ADO.NET on
' its own SqlConnection, built from a connection string, and lets Using blocks dispose it, so no
' connection or transaction is shared between calls. Writes run ExecuteNonQuery and return
' nothing. Most reads fill a DataTable or DataSet and pass it to getLista for a typed list. Batch
' calls send a whole list as one value made by TextFormatHelper.SerializeObject, one lookup builds
' its own XML string, and no method here depends on another having run first.
Imports Classes
Imports Transportes.Global.Common.TextFormat
Imports System.Data.SqlClient

Partial Public Class dalCartas_Porte
    Inherits dalBase

    ''' <summary>
    ''' Inserts one extra cost for a carta porte from the fields of umExtra, with Operador sent as a
    ''' separate argument. Each value goes through DALConn.NullValueDB before binding, and errors
    ''' raised by the procedure surface as a SqlException from ExecuteNonQuery.
    ''' </summary>
    Public Sub InserirCartaorteCustoExtra(ByVal umExtra As Classes.CartaPorteExtra, ByVal Operador As String)

        ' The Using blocks dispose the command and the connection even when a call throws, which
        ' also closes the connection, so the explicit Close further down only runs on the success
        ' path.
        Using conn As New SqlConnection(DALConn.StringCnn)
            conn.Open()

            Using cmd As New SqlCommand("InserirCartaPorteCustoExtra", conn)
                cmd.CommandType = CommandType.StoredProcedure

                cmd.Parameters.AddWithValue("@CartaPorte", DALConn.NullValueDB(umExtra.CartaPorte))
                cmd.Parameters.AddWithValue("@Extra", DALConn.NullValueDB(umExtra.Extra))
                cmd.Parameters.AddWithValue("@Descricao", DALConn.NullValueDB(umExtra.Descricao))
                cmd.Parameters.AddWithValue("@Valor", DALConn.NullValueDB(umExtra.Valor))
                cmd.Parameters.AddWithValue("@ValorFornecedor", DALConn.NullValueDB(umExtra.ValorFornecedor))
                cmd.Parameters.AddWithValue("@TaxaCombustivel", DALConn.NullValueDB(umExtra.TaxaCombustivel))

                cmd.Parameters.AddWithValue("@Operador", DALConn.NullValueDB(Operador))

                ' The rows-affected count is discarded, so an insert that matches nothing is not
                ' reported to the caller.
                cmd.ExecuteNonQuery()

                conn.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Only CartaPorte, Extra and Descricao of umExtra are sent, so the amounts it carries play no
    ''' part in choosing what the procedure removes.
    ''' </summary>
    Public Sub EliminarCartaPorteCustoExtra(ByVal umExtra As CartaPorteExtra, ByVal Operador As String)

        Using conn As New SqlConnection(DALConn.StringCnn)
            conn.Open()

            Using cmd As New SqlCommand("EliminarCartaPorteCustoExtra", conn)
                cmd.CommandType = CommandType.StoredProcedure

                cmd.Parameters.AddWithValue("@CartaPorte", DALConn.NullValueDB(umExtra.CartaPorte))
                cmd.Parameters.AddWithValue("@Extra", DALConn.NullValueDB(umExtra.Extra))
                cmd.Parameters.AddWithValue("@Descricao", DALConn.NullValueDB(umExtra.Descricao))

                cmd.Parameters.AddWithValue("@Operador", DALConn.NullValueDB(Operador))

                cmd.ExecuteNonQuery()

                conn.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Takes no filter and returns whatever list getLista builds from the single result set of
    ''' getExtras.
    ''' </summary>
    Public Function getExtras() As List(Of Extras)
        Using dt As New DataTable
            Using conn As New SqlConnection(DALConn.StringCnn)
                conn.Open()

                Using da As New SqlDataAdapter("getExtras", conn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.Fill(dt)
                    conn.Close()
                End Using
            End Using
            ' This runs inside the DataTable's Using, after the connection has closed, because
            ' Fill has already copied every row into memory.
            Return DALConn.getLista(Of Extras)(dt)
        End Using
    End Function

    ''' <summary>
    ''' Records a manually entered customer price, supplier price and fuel surcharge for one carta
    ''' porte. All three are Decimal and the carta porte is a Guid, so none of them can be Nothing.
    ''' </summary>
    Public Sub RegistarPrecoManual(ByVal CartaPorte As Guid, ByVal Valor As Decimal, ByVal ValorFornecedor As Decimal, ByVal ValorTaxaCombustivel As Decimal, ByVal Operador As String)

        Using conn As New SqlConnection(DALConn.StringCnn)
            conn.Open()

            Using cmd As New SqlCommand("RegistarPrecoManual", conn)
                cmd.CommandType = CommandType.StoredProcedure

                cmd.Parameters.AddWithValue("@CartaPorte", DALConn.NullValueDB(CartaPorte))
                cmd.Parameters.AddWithValue("@Valor", DALConn.NullValueDB(Valor))
                cmd.Parameters.AddWithValue("@ValorFornecedor", DALConn.NullValueDB(ValorFornecedor))
                cmd.Parameters.AddWithValue("@ValorTaxaCombustivel", DALConn.NullValueDB(ValorTaxaCombustivel))
                cmd.Parameters.AddWithValue("@Operador", DALConn.NullValueDB(Operador))

                cmd.ExecuteNonQuery()

                conn.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Looks up a client's cartas porte by a set of references, sending all references as one XML
    ''' string, so any number of them fits in a single parameter. Referencias must not be Nothing,
    ''' because Select is called on it.
    ''' </summary>
    Public Function getClienteReferenciaCartasPorte(ByVal cliente As String, ByVal Referencias As List(Of String)) As List(Of CartaPorteReferencia)
        Using dt As New DataTable()
            Using conn As New SqlConnection(DALConn.StringCnn)
                conn.Open()

                Using da As New SqlDataAdapter("getClienteReferenciaCartasPorte", conn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    ' cliente is bound without NullValueDB, so AddWithValue types it as nvarchar,
                    ' and a Nothing value leaves the parameter unsent.
                    da.SelectCommand.Parameters.AddWithValue("@Cliente", cliente)

                    ' For Referencias {"A","B"} this sends
                    ' "<REFERENCIAS><REFERENCIA>A</REFERENCIA><REFERENCIA>B</REFERENCIA></REFERENCIAS>".
                    ' An empty list still sends one empty REFERENCIA element,
                    ' "<REFERENCIAS><REFERENCIA></REFERENCIA></REFERENCIAS>". Each value is
                    ' XML-escaped as element text.
                    da.SelectCommand.Parameters.AddWithValue("@Referencias", $"<REFERENCIAS><REFERENCIA>{String.Join("</REFERENCIA><REFERENCIA>", Referencias.Select(Function(r) System.Security.SecurityElement.Escape(r)))}</REFERENCIA></REFERENCIAS>")

                    da.Fill(dt)
                    conn.Close()
                End Using
            End Using
            Return DALConn.getLista(Of CartaPorteReferencia)(dt)
        End Using
    End Function

    ''' <summary>
    ''' Fetches the log rows of one carta porte identified by series and number.
    ''' </summary>
    Public Function getCartaPorteLogs(ByVal Serie As String, ByVal Carta_Porte As Integer) As List(Of CartaPorteLog)
        Using dt As New DataTable
            Using conn As New SqlConnection(DALConn.StringCnn)
                conn.Open()

                Using da As New SqlDataAdapter("getCartaPorteLogs", conn)
                    ' Raises the timeout from the 30-second default to 60 seconds for this query
                    ' only. A slower run still throws a SqlException.
                    da.SelectCommand.CommandTimeout = 60
                    da.SelectCommand.CommandType = CommandType.StoredProcedure

                    da.SelectCommand.Parameters.AddWithValue("@Serie", Serie)
                    da.SelectCommand.Parameters.AddWithValue("@Carta_Porte", Carta_Porte)

                    da.Fill(dt)
                    conn.Close()
                End Using
            End Using
            Return DALConn.getLista(Of CartaPorteLog)(dt)
        End Using
    End Function

    ''' <summary>
    ''' Asks the database for the next carta porte number; the number is produced entirely by the
    ''' procedure.
    ''' </summary>
    Public Function ProximoNumero() As String
        Using conn As New SqlConnection(DALConn.StringCnn)
            conn.Open()

            Using cmd As New SqlCommand("getCartaPorteProximoNumero", conn)
                cmd.CommandType = CommandType.StoredProcedure
                ' ExecuteScalar yields the first column of the first row. CStr turns a missing row
                ' into Nothing and throws InvalidCastException on DBNull. Returning from inside
                ' the Using blocks still disposes the command and the connection.
                Return CStr(cmd.ExecuteScalar())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Records one volume audit. The properties are bound as they are, so each gets the type
    ''' AddWithValue infers from its runtime value, and a Nothing reference-type property leaves its
    ''' parameter unsent.
    ''' </summary>
    Public Sub AuditarVolume(ByVal auditoria As AuditoriaVolume)

        Using conn As New SqlConnection(DALConn.StringCnn)
            conn.Open()

            Using cmd As New SqlCommand("registarAuditoriaVolume", conn)
                cmd.CommandType = CommandType.StoredProcedure

                cmd.Parameters.AddWithValue("@Operador", auditoria.Operador)
                cmd.Parameters.AddWithValue("@Barcode", auditoria.Barcode)
                cmd.Parameters.AddWithValue("@Peso", auditoria.Peso)
                cmd.Parameters.AddWithValue("@Comprimento", auditoria.Comprimento)
                cmd.Parameters.AddWithValue("@Largura", auditoria.Largura)
                cmd.Parameters.AddWithValue("@Altura", auditoria.Altura)

                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Sub AuditarVolumes(ByVal auditoria As List(Of AuditoriaVolume))

        Using conn As New SqlConnection(DALConn.StringCnn)
            conn.Open()

            Using cmd As New SqlCommand("registarAuditoriaVolumes", conn)
                cmd.CommandType = CommandType.StoredProcedure

                cmd.Parameters.AddWithValue("@Volumes", TextFormatHelper.SerializeObject(auditoria))

                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Takes no parameters and returns every billing alert the procedure yields.
    ''' </summary>
    Public Function getAlertasFaturacao() As List(Of AlertaFaturacao)
        Using dt As New DataTable
            Using conn As New SqlConnection(DALConn.StringCnn)
                conn.Open()

                Using da As New SqlDataAdapter("getAlertasFaturacao", conn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure

                    da.Fill(dt)
                    conn.Close()
                End Using
            End Using
            Return DALConn.getLista(Of AlertaFaturacao)(dt)
        End Using
    End Function

    ''' <summary>
    ''' Saves one alert on a carta porte, with the operator taken from the alert object itself.
    ''' </summary>
    Public Sub gravarAlerta(ByVal umAlerta As CartaPorteAlertaFaturacao)

        Using conn As New SqlConnection(DALConn.StringCnn)
            conn.Open()

            Using cmd As New SqlCommand("gravarCartaPorteAlerta", conn)
                cmd.CommandType = CommandType.StoredProcedure

                ' A Nothing Observacoes is sent as NULL. The other values are passed as they are,
                ' so a Nothing among them leaves its parameter unsent, and the procedure either
                ' uses its default or fails with a missing-parameter error.
                cmd.Parameters.AddWithValue("@CartaPorte", umAlerta.CartaPorte)
                cmd.Parameters.AddWithValue("@Alerta", umAlerta.Alerta)
                cmd.Parameters.AddWithValue("@Operador", umAlerta.Operador)
                ' CObj makes the If expression typed as Object, a type that both Observacoes and
                ' DBNull.Value fit.
                cmd.Parameters.AddWithValue("@Observacoes", If(CObj(umAlerta.Observacoes), DBNull.Value))

                cmd.ExecuteNonQuery()

                conn.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Removes an alert identified by CartaPorte and Alerta. Unlike gravarAlerta, the operator
    ''' comes from a separate argument rather than from umAlerta.
    ''' </summary>
    Public Sub EliminarCartaPorteAlerta(ByVal umAlerta As CartaPorteAlertaFaturacao, ByVal Operador As String)

        Using conn As New SqlConnection(DALConn.StringCnn)
            conn.Open()

            Using cmd As New SqlCommand("EliminarCartaPorteAlerta", conn)
                cmd.CommandType = CommandType.StoredProcedure

                cmd.Parameters.AddWithValue("@CartaPorte", DALConn.NullValueDB(umAlerta.CartaPorte))
                cmd.Parameters.AddWithValue("@Alerta", DALConn.NullValueDB(umAlerta.Alerta))

                cmd.Parameters.AddWithValue("@Operador", DALConn.NullValueDB(Operador))

                cmd.ExecuteNonQuery()

                conn.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Lists alert approval requests awaiting administration. getAlertaPorTratar fills the same
    ''' PedidoAprovacaoAlerta type from a different procedure.
    ''' </summary>
    Public Function getAlertaPorAprovarAdministracao() As List(Of PedidoAprovacaoAlerta)
        Using dt As New DataTable
            Using conn As New SqlConnection(DALConn.StringCnn)
                conn.Open()

                Using da As New SqlDataAdapter("getCartaPorteAlertaFaturacaoPorAprovarAdministracao", conn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure

                    da.Fill(dt)
                    conn.Close()
                End Using
            End Using
            Return DALConn.getLista(Of PedidoAprovacaoAlerta)(dt)
        End Using
    End Function

    ''' <summary>
    ''' Alerta is a Byte, so only codes 0 to 255 can be requested, and AddWithValue sends it as
    ''' tinyint.
    ''' </summary>
    Public Function getAlertaPorTratar(ByVal Alerta As Byte) As List(Of PedidoAprovacaoAlerta)
        Using dt As New DataTable
            Using conn As New SqlConnection(DALConn.StringCnn)
                conn.Open()

                Using da As New SqlDataAdapter("getCartaPorteAlertaFaturacaoPorTratar", conn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Alerta", Alerta)

                    da.Fill(dt)
                    conn.Close()
                End Using
            End Using
            Return DALConn.getLista(Of PedidoAprovacaoAlerta)(dt)
        End Using
    End Function

    ''' <summary>
    ''' Marks an alert as handled. The operator recorded is the request's OperadorAprovacao, not a
    ''' separate argument.
    ''' </summary>
    Public Sub RegistarAlertaTratado(ByVal umPedido As PedidoAprovacaoAlerta)

        Using conn As New SqlConnection(DALConn.StringCnn)
            conn.Open()

            Using cmd As New SqlCommand("RegistarAlertaTratado", conn)
                cmd.CommandType = CommandType.StoredProcedure

                cmd.Parameters.AddWithValue("@CartaPorte", umPedido.CartaPorte)
                cmd.Parameters.AddWithValue("@Alerta", umPedido.Alerta)
                cmd.Parameters.AddWithValue("@Operador", umPedido.OperadorAprovacao)

                cmd.ExecuteNonQuery()

                conn.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Records the administration decision on an alert request, using the same CartaPorte and
    ''' Alerta key as RegistarAlertaTratado.
    ''' </summary>
    Public Sub RegistarAlertaAprovarAdministracao(ByVal umPedido As PedidoAprovacaoAlerta)

        Using conn As New SqlConnection(DALConn.StringCnn)
            conn.Open()

            Using cmd As New SqlCommand("RegistarAlertaAprovarAdministracao", conn)
                cmd.CommandType = CommandType.StoredProcedure

                cmd.Parameters.AddWithValue("@CartaPorte", umPedido.CartaPorte)
                cmd.Parameters.AddWithValue("@Alerta", umPedido.Alerta)
                ' @Aprovador receives the request's Aprovado property, and @Operador below
                ' receives OperadorAprovacao, so both must be filled on umPedido before the call.
                cmd.Parameters.AddWithValue("@Aprovador", umPedido.Aprovado)
                cmd.Parameters.AddWithValue("@Operador", umPedido.OperadorAprovacao)

                cmd.ExecuteNonQuery()

                conn.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Loads cartas porte by barcode together with their volumes in one call. The procedure returns
    ''' the cartas as its first result set and the volumes as its second.
    ''' </summary>
    Public Function Lista(ByVal Barcodes As List(Of String)) As List(Of clsCartas_Porte)
        ' A DataSet keeps both result sets as Tables(0) and Tables(1). If the procedure returns
        ' only one set, Tables(1) throws IndexOutOfRangeException.
        Dim dt As New DataSet
        Using conn As New SqlConnection(StringCnn)
            conn.Open()

            Using da As New SqlDataAdapter("verCartasPorteBarCode", conn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.Parameters.AddWithValue("@BarCodes", TextFormatHelper.SerializeObject(Barcodes))
                da.Fill(dt)
            End Using

            ' Both lists are built from memory, since Fill has already read every row.
            Dim ListaCartas As List(Of clsCartas_Porte) = DALConn.getLista(Of clsCartas_Porte)(dt.Tables(0))
            Dim ListaVolumes As List(Of clsCP_Pacotes) = DALConn.getLista(Of clsCP_Pacotes)(dt.Tables(1))

            ' When getLista gives Nothing for the cartas, that Nothing is returned as it is.
            If Not ListaCartas Is Nothing Then
                ListaCartas.ForEach(
                    Sub(CartaPorte)
                        ' Each carta gets a new list of the volumes whose ID_CP equals its ID, or
                        ' an empty list when none match. For example, cartas A and B with volumes
                        ' tagged A, A and B give A two volumes and B one, and a volume tagged with
                        ' neither is dropped. Each carta scans the whole volume list.
                        CartaPorte.ListaVolumes = (From Volumes In ListaVolumes
                                                   Where CartaPorte.ID = Volumes.ID_CP
                                                   Select Volumes).ToList()
                    End Sub)
            End If

            Return ListaCartas
        End Using
    End Function

    Public Sub RegistarEntregas(ByVal Entregas As List(Of Classes.RegistoEntrega))

        Using conn As New SqlConnection(StringCnn)
            conn.Open()

            Using cmd As New SqlCommand("RegistarEntregas", conn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Entregas", TextFormatHelper.SerializeObject(Entregas))
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Sub RegistarExtras(ByVal CartaPorte As Guid, ByVal Extra As String, ByVal Descricao As String, ByVal Valor As Decimal, ByVal ValorFornecedor As Decimal, ByVal TaxaCombustivel As String)

        Using conn As New SqlConnection(StringCnn)
            conn.Open()

            Using cmd As New SqlCommand("Registar_Extras", conn)
                cmd.CommandType = CommandType.StoredProcedure

                cmd.Parameters.AddWithValue("@Carta_Porte_ID", CartaPorte)
                cmd.Parameters.AddWithValue("@Extra", Extra)
                cmd.Parameters.AddWithValue("@Descricao", Descricao)
                cmd.Parameters.AddWithValue("@Valor", Valor)
                cmd.Parameters.AddWithValue("@ValorFornecedor", ValorFornecedor)
                cmd.Parameters.AddWithValue("@TaxaCombustivel", TaxaCombustivel)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Reads every digital POD the procedure returns, with no filter, and builds the list through
    ''' getLista.
    ''' </summary>
    Public Function getPODsDigitais() As List(Of PODDigital)
        Using dt As New DataTable
            Using conn As New SqlConnection(StringCnn)
                conn.Open()

                Using da As New SqlDataAdapter("getPODsDigitais", conn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.Fill(dt)
                End Using
            End Using
            Return getLista(Of PODDigital)(dt)
        End Using
    End Function

    Public Sub EliminarPODsDigitais(ByVal Pods As List(Of Guid))

        Using conn As New SqlConnection(StringCnn)
            conn.Open()

            Using cmd As New SqlCommand("EliminarPODsDigitais", conn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@PODs", TextFormatHelper.SerializeObject(Pods))
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Files a client's request to cancel one carta porte, sending the carta porte Guid and the
    ''' client code.
    ''' </summary>
    Public Sub PedidoAnulacaoCartaPorteCliente(ByVal CartaPorte As Guid, ByVal Cliente As String)

        Using conn As New SqlConnection(StringCnn)
            conn.Open()

            Using cmd As New SqlCommand("PedidoAnulacaoCartaPorteCliente", conn)
                cmd.CommandType = CommandType.StoredProcedure

                cmd.Parameters.AddWithValue("@CartaPorte", CartaPorte)
                cmd.Parameters.AddWithValue("@Cliente", Cliente)

                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Sends all tracking numbers as one serialized value and returns the ones the procedure
    ''' reports in its Carta_Porte_Ext column, in row order. Deciding which numbers exist is left to
    ''' the procedure.
    ''' </summary>
    Public Function ExistTrackingNumbers(TrackingNumbers As List(Of String)) As List(Of String)
        Using dt As New DataTable()
            Using conn As New SqlConnection(StringCnn)
                conn.Open()

                Using da As New SqlDataAdapter("ExistTrackingNumbers", conn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@TrackingNumbers", TextFormatHelper.SerializeObject(TrackingNumbers))

                    da.Fill(dt)
                End Using
            End Using

            ' CType to Char() takes the column's string value, and New String rebuilds it, so each
            ' row becomes one String. A DBNull value cannot be converted and throws.
            Return dt.AsEnumerable().Select(Function(x) New String(CType(x("Carta_Porte_Ext"), Char()))).ToList()
        End Using
    End Function

    Public Sub InserirCartasPorteUPS(ByVal CartasPorte As List(Of clsCartas_Porte))
        Using dt As New DataTable
            Using conn As New SqlConnection(StringCnn)
                conn.Open()

                Using cmd As New SqlCommand("InserirCartasPorteUPS", conn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@CartasPorte", TextFormatHelper.SerializeObject(CartasPorte))
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Reassigns the carta porte with this ID to another client, with Operador passed along to the
    ''' procedure.
    ''' </summary>
    Public Sub AlterarCartaPorteCliente(ByVal ID As Guid, ByVal Cliente As String, ByVal Operador As String)
        Using dt As New DataTable
            Using conn As New SqlConnection(StringCnn)
                conn.Open()

                Using cmd As New SqlCommand("AlterarCartaPorteCliente", conn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@ID", ID)
                    cmd.Parameters.AddWithValue("@Cliente", Cliente)
                    cmd.Parameters.AddWithValue("@Operador", Operador)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Using
    End Sub

End Class
