' Wraps stored procedures for consignment notes (cartas de porte): a paged search, log retrieval,
' acceptance of insurance, adding and cancelling DAC, lookup of warning texts, yes/no zone and
' country checks, and recording proof of delivery. Each method opens its own SqlConnection from
' DALConn.StringCnn and calls one stored procedure. Read methods fill a DataTable and map it to
' objects, strings or a Boolean. Write methods run ExecuteNonQuery and return nothing. The methods
' share no state and can be called in any order; only Pesquisa writes back into an object it
' receives, updating the paging fields of the caller's parameters.
Imports Classes
Imports Transportes.Global.Common.TextFormat
Imports System.Data.SqlClient

Partial Public Class dalCartas_Porte
    Inherits dalBase

#Region "CRUD"

    ''' <summary>
    ''' Runs the search procedure and turns every returned row into a carta de porte object. It also
    ''' copies the paging totals from the rows into parametros.Paginacao, so the caller reads both
    ''' the page of results and the paging state after one call. parametros and its Paginacao must
    ''' not be Nothing, because both are dereferenced.
    ''' </summary>
    Public Function Pesquisa(parametros As PesquisaCartasPorte) As List(Of clsCartas_Porte)
        Dim lista As New List(Of clsCartas_Porte)
        Using tabela As New DataTable
            Using cn As New SqlConnection(DALConn.StringCnn)
                cn.Open()
                Using da As New SqlDataAdapter("PesquisaCartasPorte", cn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    ' The whole filter object is serialized by TextFormatHelper into one text
                    ' parameter. A filter field added to PesquisaCartasPorte therefore reaches the
                    ' procedure with no change here, as long as the procedure reads it from that
                    ' text.
                    da.SelectCommand.Parameters.AddWithValue("@Parametros", TextFormatHelper.SerializeObject(parametros))

                    ' The connection is already open here, so Fill leaves it open. The enclosing
                    ' Using blocks close and dispose it once the table is loaded.
                    da.Fill(tabela)
                End Using
            End Using

            ' These are the paging defaults for an empty result. With no rows the caller sees
            ' TotalItems 0 and PageNumber 1. With rows, the loop below overwrites both values.
            parametros.Paginacao.TotalItems = 0
            parametros.Paginacao.PageNumber = 1

            If tabela IsNot Nothing Then
                For Each linha As DataRow In tabela.Rows
                    ' A clsSCartas_Porte is built and added to a list typed as clsCartas_Porte.
                    ' The mapping below fills its properties straight from the column names, so
                    ' renaming a column in the procedure breaks this code at run time with a
                    ' missing-column error.
                    Dim obj As New clsSCartas_Porte
                    ' ID and CartaPorte are read without DALConn.NullValue, so the procedure is
                    ' expected to return both as non-null. CStr on a DBNull CartaPorte would
                    ' throw.
                    obj.ID = linha("ID").ToString()
                    obj.CartaPorte = CStr(linha("CartaPorte"))
                    obj.Cliente = CStr(DALConn.NullValue(linha("Cliente")))
                    obj.Servico = CStr(DALConn.NullValue(linha("Servico")))
                    obj.De = CStr(DALConn.NullValue(linha("De")))
                    obj.NomeRemetente = CStr(DALConn.NullValue(linha("NomeRemetente")))
                    obj.TelefoneRemetente = CStr(DALConn.NullValue(linha("TelefoneRemetente")))
                    obj.Morada1Remetente = CStr(DALConn.NullValue(linha("Morada1Remetente")))
                    obj.Morada2Remetente = CStr(DALConn.NullValue(linha("Morada2Remetente")))
                    obj.CodigoPostalRemetente = CStr(DALConn.NullValue(linha("CodigoPostalRemetente")))
                    obj.CidadeRemetente = CStr(DALConn.NullValue(linha("CidadeRemetente")))
                    obj.PaisRemetente = CStr(DALConn.NullValue(linha("PaisRemetente")))
                    obj.Para = CStr(DALConn.NullValue(linha("Para")))
                    obj.NomeDestinatario = CStr(DALConn.NullValue(linha("NomeDestinatario")))
                    obj.TelefoneDestinatario = CStr(DALConn.NullValue(linha("TelefoneDestinatario")))
                    obj.Morada1Destinatario = CStr(DALConn.NullValue(linha("Morada1Destinatario")))
                    obj.Morada2Destinatario = CStr(DALConn.NullValue(linha("Morada2Destinatario")))
                    obj.CodigoPostalDestinatario = CStr(DALConn.NullValue(linha("CodigoPostalDestinatario")))
                    obj.CidadeDestinatario = CStr(DALConn.NullValue(linha("CidadeDestinatario")))
                    obj.PaisDestinatario = CStr(DALConn.NullValue(linha("PaisDestinatario")))
                    ' The numeric, date and Boolean columns are converted with CDec, CDate and
                    ' CType after NullValue. Any value that cannot convert to the target type
                    ' raises an exception, and the whole search then fails rather than skipping
                    ' the row.
                    obj.Valor = CDec(DALConn.NullValue(linha("Valor")))
                    obj.Empresa_Externa = CStr(DALConn.NullValue(linha("Empresa_Externa")))
                    obj.Num_Carta_Porte_Ext = CStr(DALConn.NullValue(linha("Num_Carta_Porte_Ext")))
                    obj.Servico_Ext = CStr(DALConn.NullValue(linha("Servico_Ext")))
                    ' Total_Pacotes is narrowed to Short. A stored count above 32767 would
                    ' overflow here.
                    obj.Total_Pacotes = CType(DALConn.NullValue(linha("Total_Pacotes")), Short)
                    obj.Total_Kgs = CType(DALConn.NullValue(linha("Total_Kgs")), Decimal)
                    obj.Data = CDate(DALConn.NullValue(linha("Data")))
                    obj.Estado = CStr(DALConn.NullValue(linha("Estado")))
                    obj.Tipo_Pacote = CStr(DALConn.NullValue(linha("Tipo_Pacote")))
                    obj.Pedido_Documento = CType(DALConn.NullValue(linha("Pedido_Documento")), Boolean)
                    obj.Pedido_Documento_Observacoes = CStr(DALConn.NullValue(linha("Pedido_Documento_Observacoes")))
                    obj.Valor_Mercadoria = CType(DALConn.NullValue(linha("Valor_Mercadoria")), Decimal)
                    obj.Prova_Entrega = CStr(DALConn.NullValue(linha("Prova_Entrega")))
                    obj.USA_EstadoRemetente = CStr(DALConn.NullValue(linha("USA_EstadoRemetente")))
                    obj.USA_EstadoDestinatario = CStr(DALConn.NullValue(linha("USA_EstadoDestinatario")))
                    obj.Recolha_Entrega = CType(DALConn.NullValue(linha("Recolha_Entrega")), Boolean)
                    obj.EntregaSabado = CType(DALConn.NullValue(linha("EntregaSabado")), Boolean)
                    obj.DAC = CType(DALConn.NullValue(linha("DAC")), String)
                    obj.NomeServico = CType(DALConn.NullValue(linha("NomeServico")), String)
                    obj.NomeCliente = CType(DALConn.NullValue(linha("NomeCliente")), String)
                    obj.Filial = CType(DALConn.NullValue(linha("Filial")), String)
                    obj.FilialDestino = CType(DALConn.NullValue(linha("FilialDestino")), String)

                    ' Every row carries the same paging columns, and each iteration overwrites the
                    ' previous values, so the last row wins. For example, three rows that each
                    ' report TotalItems 57 and PageNumber 2 leave Paginacao at 57 and 2.
                    parametros.Paginacao.TotalItems = CInt(DALConn.NullValue(linha("TotalItems")))
                    parametros.Paginacao.PageNumber = CInt(DALConn.NullValue(linha("PageNumber")))
                    lista.Add(obj)
                Next
            End If
        End Using
        Return lista
    End Function

    ''' <summary>
    ''' Fetches the log entries of one carta de porte by its Guid. The whole table is mapped in one
    ''' step by the generic DALConn.getLista helper, not column by column.
    ''' </summary>
    Public Function getCartaPorteLogs(ByVal ID As Guid) As List(Of CartaPorteLog)
        Using tabela As New DataTable
            Using cn As New SqlConnection(DALConn.StringCnn)
                cn.Open()
                Using da As New SqlDataAdapter("getCartaPorteIDLogs", cn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@ID", ID)

                    da.Fill(tabela)

                    cn.Close()
                End Using
            End Using

            ' getLista decides how columns map to CartaPorteLog properties. A property the
            ' procedure does not return is handled by that helper, not here.
            Return DALConn.getLista(Of CartaPorteLog)(tabela, "")
        End Using
    End Function

#End Region

    ''' <summary>
    ''' Records the acceptance of insurance for the note identified by Serie and Carta_Porte. It
    ''' passes the state, operator, insured value, goods type and description to the procedure. The
    ''' insured value is sent as given, with no charge amount, unlike the ValorManual variant below.
    ''' </summary>
    Public Sub AceitarCartaPorteSeguro(ByVal Estado_Seguro As String,
                               ByVal Serie As String,
                               ByVal Carta_Porte As Integer,
                               ByVal Operador As String,
                               ByVal ValorSeguro As Decimal,
                               ByVal Tipo_Mercadoria_Seguro As String,
                               ByVal Descricao_Mercadoria_Seguro As String)

        ' This is a silent guard: an empty or Nothing Serie, or a number of 0 or below, returns
        ' without touching the database and without an error. A call with Carta_Porte = 0, for
        ' example, does nothing. The caller cannot tell this case apart from success.
        If String.IsNullOrEmpty(Serie) OrElse Carta_Porte <= 0 Then
            Exit Sub
        End If

        Using tabela As New DataTable
            Using cn As New SqlConnection(DALConn.StringCnn)
                cn.Open()
                Using cmd As New SqlCommand("AceitarCartaPorteSeguro", cn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@Estado_Seguro", Estado_Seguro)
                    cmd.Parameters.AddWithValue("@Serie", Serie)
                    cmd.Parameters.AddWithValue("@Carta_Porte", Carta_Porte)
                    cmd.Parameters.AddWithValue("@Operador", Operador)
                    cmd.Parameters.AddWithValue("@ValorSeguro", ValorSeguro)
                    cmd.Parameters.AddWithValue("@Tipo_Mercadoria_Seguro", Tipo_Mercadoria_Seguro)
                    cmd.Parameters.AddWithValue("@Descricao_Mercadoria_Seguro", Descricao_Mercadoria_Seguro)

                    ' Operador, Estado_Seguro and the text fields are passed unchecked. Any
                    ' validation of them happens in the procedure.
                    cmd.ExecuteNonQuery()
                End Using
                cn.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' This is the same flow as AceitarCartaPorteSeguro, but it calls a separate procedure and also
    ''' sends ValorSeguroCobrar. That lets the amount to charge differ from the insured value when
    ''' the amount is entered by hand. It uses the same silent guard on Serie and Carta_Porte.
    ''' </summary>
    Public Sub AceitarCartaPorteSeguroValorManual(ByVal Estado_Seguro As String,
                           ByVal Serie As String,
                           ByVal Carta_Porte As Integer,
                           ByVal Operador As String,
                           ByVal ValorSeguro As Decimal,
                           ByVal ValorSeguroCobrar As Decimal,
                           ByVal Tipo_Mercadoria_Seguro As String,
                           ByVal Descricao_Mercadoria_Seguro As String)

        If String.IsNullOrEmpty(Serie) OrElse Carta_Porte <= 0 Then
            Exit Sub
        End If

        Using tabela As New DataTable
            Using cn As New SqlConnection(DALConn.StringCnn)
                cn.Open()
                Using cmd As New SqlCommand("AceitarCartaPorteSeguroValorManual", cn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@Estado_Seguro", Estado_Seguro)
                    cmd.Parameters.AddWithValue("@Serie", Serie)
                    cmd.Parameters.AddWithValue("@Carta_Porte", Carta_Porte)
                    cmd.Parameters.AddWithValue("@Operador", Operador)
                    cmd.Parameters.AddWithValue("@ValorSeguro", ValorSeguro)
                    ' This is the one parameter that sets this variant apart from
                    ' AceitarCartaPorteSeguro. Keep the two parameter lists in step when the
                    ' procedures change.
                    cmd.Parameters.AddWithValue("@ValorSeguroCobrar", ValorSeguroCobrar)
                    cmd.Parameters.AddWithValue("@Tipo_Mercadoria_Seguro", Tipo_Mercadoria_Seguro)
                    cmd.Parameters.AddWithValue("@Descricao_Mercadoria_Seguro", Descricao_Mercadoria_Seguro)

                    cmd.ExecuteNonQuery()
                End Using
                cn.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Cancels DAC for one note through the procedure, recording the operator. An empty Serie or a
    ''' non-positive number makes the call return without effect.
    ''' </summary>
    Public Sub AnularCartaPorteDAC(ByVal Serie As String,
                               ByVal Carta_Porte As Integer,
                               ByVal Operador As String)

        If String.IsNullOrEmpty(Serie) OrElse Carta_Porte <= 0 Then
            Exit Sub
        End If

        Using tabela As New DataTable
            Using cn As New SqlConnection(DALConn.StringCnn)
                cn.Open()
                Using cmd As New SqlCommand("AnularCartaPorteDAC", cn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@Serie", Serie)
                    cmd.Parameters.AddWithValue("@Carta_Porte", Carta_Porte)
                    cmd.Parameters.AddWithValue("@Operador", Operador)

                    cmd.ExecuteNonQuery()
                End Using
                cn.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' This is the mirror of AnularCartaPorteDAC: it adds DAC to the note and uses the same guard
    ''' and parameters. Only the procedure name differs, so the two calls must stay paired with
    ''' their procedures.
    ''' </summary>
    Public Sub AdicionarCartaPorteDAC(ByVal Serie As String,
                                   ByVal Carta_Porte As Integer,
                                   ByVal Operador As String)

        If String.IsNullOrEmpty(Serie) OrElse Carta_Porte <= 0 Then
            Exit Sub
        End If

        Using tabela As New DataTable
            Using cn As New SqlConnection(DALConn.StringCnn)
                cn.Open()
                Using cmd As New SqlCommand("AdicionarCartaPorteDAC", cn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@Serie", Serie)
                    cmd.Parameters.AddWithValue("@Carta_Porte", Carta_Porte)
                    cmd.Parameters.AddWithValue("@Operador", Operador)

                    cmd.ExecuteNonQuery()
                End Using
                cn.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Returns the extra warning texts that match a shipment described by client, service, origin,
    ''' destination and package type. Each Nothing or empty argument is sent as an empty string,
    ''' never as DBNull, so the procedure always receives all nine parameters.
    ''' </summary>
    Public Function getCartasPorteAvisosExtras(ByVal Cliente As String, ByVal Servico As String, ByVal CodigoPostalOrigem As String, ByVal LocalidadeOrigem As String, ByVal PaisOrigem As String, ByVal CodigoPostalDestino As String, ByVal LocalidadeDestino As String, ByVal PaisDestino As String, ByVal TipoPacote As String) As List(Of String)
        Using tabela As New DataTable
            Using cn As New SqlConnection(DALConn.StringCnn)
                cn.Open()
                Using da As New SqlDataAdapter("getCartasPorteAvisosExtras", cn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    ' The If(String.IsNullOrEmpty(...), "", ...) pattern maps Nothing to "". This
                    ' avoids AddWithValue receiving Nothing, and it makes a missing value and an
                    ' empty value reach the procedure the same way.
                    da.SelectCommand.Parameters.AddWithValue("@Cliente", If(String.IsNullOrEmpty(Cliente), "", Cliente))
                    da.SelectCommand.Parameters.AddWithValue("@Servico", If(String.IsNullOrEmpty(Servico), "", Servico))
                    da.SelectCommand.Parameters.AddWithValue("@CodigoPostalOrigem", If(String.IsNullOrEmpty(CodigoPostalOrigem), "", CodigoPostalOrigem))
                    da.SelectCommand.Parameters.AddWithValue("@LocalidadeOrigem", If(String.IsNullOrEmpty(LocalidadeOrigem), "", LocalidadeOrigem))
                    da.SelectCommand.Parameters.AddWithValue("@PaisOrigem", If(String.IsNullOrEmpty(PaisOrigem), "", PaisOrigem))
                    da.SelectCommand.Parameters.AddWithValue("@CodigoPostalDestino", If(String.IsNullOrEmpty(CodigoPostalDestino), "", CodigoPostalDestino))
                    da.SelectCommand.Parameters.AddWithValue("@LocalidadeDestino", If(String.IsNullOrEmpty(LocalidadeDestino), "", LocalidadeDestino))
                    da.SelectCommand.Parameters.AddWithValue("@PaisDestino", If(String.IsNullOrEmpty(PaisDestino), "", PaisDestino))
                    da.SelectCommand.Parameters.AddWithValue("@TipoPacote", If(String.IsNullOrEmpty(TipoPacote), "", TipoPacote))
                    da.Fill(tabela)
                End Using
                cn.Close()
            End Using

            If tabela IsNot Nothing Then
                ' Each row's Extra column is converted to a Char array and a new String is built
                ' from it, giving one string per row in table order. No rows give an empty list,
                ' not Nothing.
                Return tabela.Rows.Cast(Of [Object])().Select(Function(x) New String(CType(x("Extra"), Char()))).ToList()
            End If
        End Using

        Return Nothing
    End Function

    ''' <summary>
    ''' Like getCartasPorteAvisosExtras, but keyed only on destination postcode and country, through
    ''' its own procedure. It returns one string per row from the Extra column, with the same
    ''' conversion.
    ''' </summary>
    Public Function getCartasPorteAvisosRedur(ByVal CodigoPostalDestino As String, ByVal PaisDestino As String) As List(Of String)
        Using tabela As New DataTable
            Using cn As New SqlConnection(DALConn.StringCnn)
                cn.Open()
                Using da As New SqlDataAdapter("getCartasPorteAvisosRedur", cn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@CodigoPostalDestino", If(String.IsNullOrEmpty(CodigoPostalDestino), "", CodigoPostalDestino))
                    da.SelectCommand.Parameters.AddWithValue("@PaisDestino", If(String.IsNullOrEmpty(PaisDestino), "", PaisDestino))
                    da.Fill(tabela)
                End Using
                cn.Close()
            End Using

            If tabela IsNot Nothing Then
                Return tabela.Rows.Cast(Of [Object])().Select(Function(x) New String(CType(x("Extra"), Char()))).ToList()
            End If
        End Using

        Return Nothing
    End Function

    ''' <summary>
    ''' A yes/no check: it returns True when the procedure returns at least one row for the
    ''' destination postcode, locality and country. The row contents are ignored, so the procedure
    ''' only has to signal a match by returning something.
    ''' </summary>
    Public Function getSeZonaExtentidaUPS(ByVal CodigoPostalDestino As String, ByVal LocalidadeDestino As String, ByVal PaisDestino As String) As Boolean
        Using tabela As New DataTable
            Using cn As New SqlConnection(DALConn.StringCnn)
                cn.Open()
                Using da As New SqlDataAdapter("getSeZonaExtentidaUPS", cn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@CodigoPostalDestino", If(String.IsNullOrEmpty(CodigoPostalDestino), "", CodigoPostalDestino))
                    da.SelectCommand.Parameters.AddWithValue("@LocalidadeDestino", If(String.IsNullOrEmpty(LocalidadeDestino), "", LocalidadeDestino))
                    da.SelectCommand.Parameters.AddWithValue("@PaisDestino", If(String.IsNullOrEmpty(PaisDestino), "", PaisDestino))
                    da.Fill(tabela)
                End Using
                cn.Close()
            End Using

            ' Only the row count matters. One row or fifty rows both give True, and an empty
            ' result gives False.
            If tabela IsNot Nothing AndAlso tabela.Rows.Count > 0 Then
                Return True
            End If
        End Using

        Return False
    End Function

    ''' <summary>
    ''' The same existence pattern with a single destination country. Nothing or an empty country is
    ''' sent as "", so the answer for a missing country is whatever the procedure returns for an
    ''' empty string.
    ''' </summary>
    Public Function getSePaisUE(ByVal PaisDestino As String) As Boolean
        Using tabela As New DataTable
            Using cn As New SqlConnection(DALConn.StringCnn)
                cn.Open()
                Using da As New SqlDataAdapter("getSePaisUE", cn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@PaisDestino", If(String.IsNullOrEmpty(PaisDestino), "", PaisDestino))
                    da.Fill(tabela)
                End Using
                cn.Close()
            End Using

            If tabela IsNot Nothing AndAlso tabela.Rows.Count > 0 Then
                Return True
            End If
        End Using

        Return False
    End Function

    ''' <summary>
    ''' This three-argument overload checks service plus destination and sender country. It calls a
    ''' different procedure from the five-argument overload below, so the two overloads can answer
    ''' differently for the same service and countries.
    ''' </summary>
    Public Function getSeServicoZona(ByVal Servico As String, ByVal PaisDestino As String, ByVal PaisRemetente As String) As Boolean
        Using tabela As New DataTable
            Using cn As New SqlConnection(DALConn.StringCnn)
                cn.Open()
                ' The procedure name here differs from the one used by the five-argument overload.
                ' Choosing an overload therefore also chooses which procedure runs.
                Using da As New SqlDataAdapter("getSeServicoZonaXPTO", cn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Servico", If(String.IsNullOrEmpty(Servico), "", Servico))
                    da.SelectCommand.Parameters.AddWithValue("@PaisDestino", If(String.IsNullOrEmpty(PaisDestino), "", PaisDestino))
                    da.SelectCommand.Parameters.AddWithValue("@PaisRemetente", If(String.IsNullOrEmpty(PaisRemetente), "", PaisRemetente))
                    da.Fill(tabela)
                End Using
                cn.Close()
            End Using

            If tabela IsNot Nothing AndAlso tabela.Rows.Count > 0 Then
                Return True
            End If
        End Using

        Return False
    End Function

    ''' <summary>
    ''' This overload adds origin and destination postcodes, so the zone check can work at postcode
    ''' level. It returns True when the procedure returns at least one row.
    ''' </summary>
    Public Function getSeServicoZona(ByVal Servico As String, ByVal PaisDestino As String, ByVal PaisRemetente As String, ByVal CodigoPostalOrigem As String, ByVal CodigoPostalDestino As String) As Boolean
        Using tabela As New DataTable
            Using cn As New SqlConnection(DALConn.StringCnn)
                cn.Open()
                Using da As New SqlDataAdapter("getSeServicoZona", cn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Servico", If(String.IsNullOrEmpty(Servico), "", Servico))
                    da.SelectCommand.Parameters.AddWithValue("@PaisDestino", If(String.IsNullOrEmpty(PaisDestino), "", PaisDestino))
                    da.SelectCommand.Parameters.AddWithValue("@PaisRemetente", If(String.IsNullOrEmpty(PaisRemetente), "", PaisRemetente))
                    da.SelectCommand.Parameters.AddWithValue("@CodigoPostalOrigem", If(String.IsNullOrEmpty(CodigoPostalOrigem), "", CodigoPostalOrigem))
                    da.SelectCommand.Parameters.AddWithValue("@CodigoPostalDestino", If(String.IsNullOrEmpty(CodigoPostalDestino), "", CodigoPostalDestino))
                    da.Fill(tabela)
                End Using
                cn.Close()
            End Using

            If tabela IsNot Nothing AndAlso tabela.Rows.Count > 0 Then
                Return True
            End If
        End Using

        Return False
    End Function

    ''' <summary>
    ''' This variant uses destination postcode but no origin postcode, and calls its own procedure.
    ''' Callers pick among getSeServicoZona, its overload and this one by which inputs they hold.
    ''' </summary>
    Public Function getSeServicoZonaFat(ByVal Servico As String, ByVal PaisDestino As String, ByVal PaisRemetente As String, ByVal CodigoPostalDestino As String) As Boolean
        Using tabela As New DataTable
            Using cn As New SqlConnection(DALConn.StringCnn)
                cn.Open()
                Using da As New SqlDataAdapter("getSeServicoZonaFat", cn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Servico", If(String.IsNullOrEmpty(Servico), "", Servico))
                    da.SelectCommand.Parameters.AddWithValue("@PaisDestino", If(String.IsNullOrEmpty(PaisDestino), "", PaisDestino))
                    da.SelectCommand.Parameters.AddWithValue("@PaisRemetente", If(String.IsNullOrEmpty(PaisRemetente), "", PaisRemetente))
                    da.SelectCommand.Parameters.AddWithValue("@CodigoPostalDestino", If(String.IsNullOrEmpty(CodigoPostalDestino), "", CodigoPostalDestino))
                    da.Fill(tabela)
                End Using
                cn.Close()
            End Using

            If tabela IsNot Nothing AndAlso tabela.Rows.Count > 0 Then
                Return True
            End If
        End Using

        Return False
    End Function

    ''' <summary>
    ''' Stores a proof-of-delivery reference for a note identified by the external company and its
    ''' external note number. Unlike the other write methods, it has no guard, so every argument
    ''' reaches the procedure as passed, and any check is left to the procedure.
    ''' </summary>
    Public Sub Registar_Provas_Entrega(Empresa As String, Carta_Porte_Ext As String, URL As String)
        Using cn As New SqlConnection(DALConn.StringCnn)
            cn.Open()
            Using cm As New SqlCommand("Inserir_Prova_Entrega_2", cn)
                cm.CommandType = CommandType.StoredProcedure
                cm.Parameters.AddWithValue("@Empresa_Externa", Empresa)
                cm.Parameters.AddWithValue("@Num_Carta_Porte_Ext", Carta_Porte_Ext)
                cm.Parameters.AddWithValue("@Prova_Entrega", URL)
                cm.ExecuteNonQuery()
            End Using
            cn.Close()
        End Using
    End Sub

End Class
