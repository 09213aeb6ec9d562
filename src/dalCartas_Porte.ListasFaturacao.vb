' Reads shipment records (Carta_Porte) from SQL Server stored procedures and turns them into lists
' or tables for display and invoicing. Lista_UPS maps each row of a data reader into a
' clsCarta_Porte_UPS by hand, and Historico returns the raw first table for a date range. The
' three Lista_Faturacao variants each fill a DataSet on their own SqlConnection and pass it to
' ListaFaturacaoCarregarDados, which builds the clsCartas_Porte list for all of them. Two variants
' take a list of codes sent as one XML string, and one takes a date range. The methods share no
' state beyond the connection settings in DALConn.
Imports System.Data.SqlClient
Imports Classes
Imports Transportes.Global.Common.TextFormat

Partial Public Class dalCartas_Porte
    Inherits dalBase

    ''' <summary>
    ''' Runs Ver_CP_UPS with no parameters and builds one object per returned row, in reader order.
    ''' No rows, or a Nothing reader, gives an empty list rather than Nothing.
    ''' </summary>
    Public Function Lista_UPS() As List(Of clsCarta_Porte_UPS)
        Dim Resultados As New List(Of clsCarta_Porte_UPS)

        ' The Using block closes and disposes the reader even if a column lookup throws partway
        ' through a row.
        Using dbReader As IDataReader = DALConn.defaultDB.ExecuteReader("Ver_CP_UPS")
            If Not dbReader Is Nothing Then
                Dim obj As clsCarta_Porte_UPS
                Do While dbReader.Read
                    obj = New clsCarta_Porte_UPS
                    With obj
                        ' IIf evaluates both branches, so ToString() runs even on NULL.
                        ' DBNull.ToString() returns an empty string, so it does not throw, and the
                        ' Nothing branch is still the one returned. IIf returns Object, so every
                        ' assignment here relies on late-bound conversion. If a property is a
                        ' value type, a NULL column arrives as that type's default (for example 0)
                        ' and not as an absent value.
                        .ID = IIf(dbReader("ID") Is DBNull.Value, Nothing, dbReader("ID").ToString())
                        .Carta_Porte = IIf(dbReader("Carta_Porte") Is DBNull.Value, Nothing, dbReader("Carta_Porte"))
                        .Serie = IIf(dbReader("Serie") Is DBNull.Value, Nothing, dbReader("Serie"))
                        .Utilizador = IIf(dbReader("Utilizador") Is DBNull.Value, Nothing, dbReader("Utilizador"))
                        .Cliente = IIf(dbReader("Cliente") Is DBNull.Value, Nothing, dbReader("Cliente"))
                        .Servico = IIf(dbReader("Servico") Is DBNull.Value, Nothing, dbReader("Servico"))
                        .De = IIf(dbReader("De") Is DBNull.Value, Nothing, dbReader("De"))
                        .NomeRemetente = IIf(dbReader("NomeRemetente") Is DBNull.Value, Nothing, dbReader("NomeRemetente"))
                        .TelefoneRemetente = IIf(dbReader("TelefoneRemetente") Is DBNull.Value, Nothing, dbReader("TelefoneRemetente"))
                        .Morada1Remetente = IIf(dbReader("Morada1Remetente") Is DBNull.Value, Nothing, dbReader("Morada1Remetente"))
                        .Morada2Remetente = IIf(dbReader("Morada2Remetente") Is DBNull.Value, Nothing, dbReader("Morada2Remetente"))
                        .CodigoPostalRemetente = IIf(dbReader("CodigoPostalRemetente") Is DBNull.Value, Nothing, dbReader("CodigoPostalRemetente"))
                        .CidadeRemetente = IIf(dbReader("CidadeRemetente") Is DBNull.Value, Nothing, dbReader("CidadeRemetente"))
                        .PaisRemetente = IIf(dbReader("PaisRemetente") Is DBNull.Value, Nothing, dbReader("PaisRemetente"))
                        .USA_EstadoRemetente = IIf(dbReader("USA_EstadoRemetente") Is DBNull.Value, Nothing, dbReader("USA_EstadoRemetente"))
                        .Para = IIf(dbReader("Para") Is DBNull.Value, Nothing, dbReader("Para"))
                        .NomeDestinatario = IIf(dbReader("NomeDestinatario") Is DBNull.Value, Nothing, dbReader("NomeDestinatario"))
                        .TelefoneDestinatario = IIf(dbReader("TelefoneDestinatario") Is DBNull.Value, Nothing, dbReader("TelefoneDestinatario"))
                        .Morada1Destinatario = IIf(dbReader("Morada1Destinatario") Is DBNull.Value, Nothing, dbReader("Morada1Destinatario"))
                        .Morada2Destinatario = IIf(dbReader("Morada2Destinatario") Is DBNull.Value, Nothing, dbReader("Morada2Destinatario"))
                        .CodigoPostalDestinatario = IIf(dbReader("CodigoPostalDestinatario") Is DBNull.Value, Nothing, dbReader("CodigoPostalDestinatario"))
                        .CidadeDestinatario = IIf(dbReader("CidadeDestinatario") Is DBNull.Value, Nothing, dbReader("CidadeDestinatario"))
                        .PaisDestinatario = IIf(dbReader("PaisDestinatario") Is DBNull.Value, Nothing, dbReader("PaisDestinatario"))
                        .USA_EstadoDestinatario = IIf(dbReader("USA_EstadoDestinatario") Is DBNull.Value, Nothing, dbReader("USA_EstadoDestinatario"))
                        .Tipo_Destinatario = IIf(dbReader("Tipo_Destinatario") Is DBNull.Value, Nothing, dbReader("Tipo_Destinatario"))
                        .Contra_Reembolso = IIf(dbReader("Contra_Reembolso") Is DBNull.Value, Nothing, dbReader("Contra_Reembolso"))
                        .Valor = IIf(dbReader("Valor") Is DBNull.Value, Nothing, dbReader("Valor"))
                        .Contra_Reembolso_Valor = IIf(dbReader("Contra_Reembolso_Valor") Is DBNull.Value, Nothing, dbReader("Contra_Reembolso_Valor"))
                        .Contra_Reembolso_Percentagem = IIf(dbReader("Contra_Reembolso_Percentagem") Is DBNull.Value, Nothing, dbReader("Contra_Reembolso_Percentagem"))
                        .paga_observacoes = IIf(dbReader("paga_observacoes") Is DBNull.Value, Nothing, dbReader("paga_observacoes"))
                        .Empresa_Externa = IIf(dbReader("Empresa_Externa") Is DBNull.Value, Nothing, dbReader("Empresa_Externa"))
                        .Num_Carta_Porte_Ext = IIf(dbReader("Num_Carta_Porte_Ext") Is DBNull.Value, Nothing, dbReader("Num_Carta_Porte_Ext"))
                        .Servico_Ext = IIf(dbReader("Servico_Ext") Is DBNull.Value, Nothing, dbReader("Servico_Ext"))
                        .Total_Pacotes = IIf(dbReader("Total_Pacotes") Is DBNull.Value, Nothing, dbReader("Total_Pacotes"))
                        .Total_Kgs = IIf(dbReader("Total_Kgs") Is DBNull.Value, Nothing, dbReader("Total_Kgs"))
                        .Relacao = IIf(dbReader("Relacao") Is DBNull.Value, Nothing, dbReader("Relacao"))
                        .Taxa_Combustivel = IIf(dbReader("Taxa_Combustivel") Is DBNull.Value, Nothing, dbReader("Taxa_Combustivel"))
                        .Taxa_Combustivel_Desconto = IIf(dbReader("Taxa_Combustivel_Desconto") Is DBNull.Value, Nothing, dbReader("Taxa_Combustivel_Desconto"))
                        .Total = IIf(dbReader("Total") Is DBNull.Value, Nothing, dbReader("Total"))
                        .Data = IIf(dbReader("Data") Is DBNull.Value, Nothing, dbReader("Data"))
                        .Estado = IIf(dbReader("Estado") Is DBNull.Value, Nothing, dbReader("Estado"))
                        .Hora_Fecho = IIf(dbReader("Hora_Fecho") Is DBNull.Value, Nothing, dbReader("Hora_Fecho"))
                        .validacao = IIf(dbReader("validacao") Is DBNull.Value, Nothing, dbReader("validacao"))
                        .Tipo = IIf(dbReader("Tipo") Is DBNull.Value, Nothing, dbReader("Tipo"))
                        .Pri_NumDoc = IIf(dbReader("Pri_NumDoc") Is DBNull.Value, Nothing, dbReader("Pri_NumDoc"))
                        .Pri_TipoDoc = IIf(dbReader("Pri_TipoDoc") Is DBNull.Value, Nothing, dbReader("Pri_TipoDoc"))
                        .Pri_Serie = IIf(dbReader("Pri_Serie") Is DBNull.Value, Nothing, dbReader("Pri_Serie"))
                        .Pri_Filial = IIf(dbReader("Pri_Filial") Is DBNull.Value, Nothing, dbReader("Pri_Filial"))
                        .Filial = IIf(dbReader("Filial") Is DBNull.Value, Nothing, dbReader("Filial"))
                        .Tipo_Pacote = IIf(dbReader("Tipo_Pacote") Is DBNull.Value, Nothing, dbReader("Tipo_Pacote"))
                        .Pedido_Documento = IIf(dbReader("Pedido_Documento") Is DBNull.Value, Nothing, dbReader("Pedido_Documento"))
                        .Pedido_Documento_Observacoes = IIf(dbReader("Pedido_Documento_Observacoes") Is DBNull.Value, Nothing, dbReader("Pedido_Documento_Observacoes"))
                        .Forma_Irregular = IIf(dbReader("Forma_Irregular") Is DBNull.Value, Nothing, dbReader("Forma_Irregular"))
                        .Valor_Forma_Irregular = IIf(dbReader("Valor_Forma_Irregular") Is DBNull.Value, Nothing, dbReader("Valor_Forma_Irregular"))
                        .Seguro = IIf(dbReader("Seguro") Is DBNull.Value, Nothing, dbReader("Seguro"))
                        .Valor_Mercadoria = IIf(dbReader("Valor_Mercadoria") Is DBNull.Value, Nothing, dbReader("Valor_Mercadoria"))
                        .Seguro_Valor = IIf(dbReader("Seguro_Valor") Is DBNull.Value, Nothing, dbReader("Seguro_Valor"))
                        .Seguro_Desconto = IIf(dbReader("Seguro_Desconto") Is DBNull.Value, Nothing, dbReader("Seguro_Desconto"))
                        .Recolha_Entrega = IIf(dbReader("Recolha_Entrega") Is DBNull.Value, Nothing, dbReader("Recolha_Entrega"))
                        .Recolha_Pacotes = IIf(dbReader("Recolha_Pacotes") Is DBNull.Value, Nothing, dbReader("Recolha_Pacotes"))
                        ' Servico_UPS is read from the column Empresa_Servico, not from a column
                        ' of its own name. Renaming that column in the procedure would make this
                        ' lookup throw.
                        .Servico_UPS = IIf(dbReader("Empresa_Servico") Is DBNull.Value, Nothing, dbReader("Empresa_Servico"))
                        ' A new obj is created on each pass, so each list entry is a separate
                        ' instance and is not overwritten by the next row.
                        Resultados.Add(obj)
                    End With
                Loop
            End If
        End Using

        Return Resultados
    End Function

    ''' <summary>
    ''' Passes the two dates to Ver_CP_Data and returns the first result set untouched, with the
    ''' procedure's own column names. Tables(0) requires the procedure to return at least one result
    ''' set.
    ''' </summary>
    Public Function Historico(ByVal DataInicio As DateTime, ByVal DataFim As DateTime) As DataTable
        ' Disposing the command at the end of the Using does not affect the returned DataTable,
        ' which stays populated after the method exits.
        Using dbComm As Common.DbCommand = DALConn.defaultDB.GetStoredProcCommand("Ver_CP_Data")
            DALConn.defaultDB.AddInParameter(dbComm, "DataInicio", DbType.DateTime, DataInicio)
            DALConn.defaultDB.AddInParameter(dbComm, "DataFim", DbType.DateTime, DataFim)
            Return DALConn.defaultDB.ExecuteDataSet(dbComm).Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' Overload for an explicit list of codes. The codes travel as one XML parameter, so any number
    ''' of them costs a single round trip. A Nothing list throws at ToArray.
    ''' </summary>
    Public Function Lista_Faturacao(ByVal Cartas_Porte As List(Of String)) As List(Of clsCartas_Porte)
        Dim Resultados As System.Collections.Generic.List(Of clsCartas_Porte)
        ' For example, {"A1","B2"} becomes
        ' <Cartas_Porte><Carta_Porte>A1</Carta_Porte><Carta_Porte>B2</Carta_Porte></Cartas_Porte>.
        ' An empty list still yields one empty Carta_Porte element, because the outer tags are
        ' always added.
        Dim XMLLista As String = "<Cartas_Porte><Carta_Porte>" & String.Join("</Carta_Porte><Carta_Porte>", Cartas_Porte.ToArray) & "</Carta_Porte></Cartas_Porte>"

        ' The mapping call runs inside this Using, so the rows are read out of the DataSet before
        ' it is disposed.
        Using ds As New DataSet
            ' The connection is opened explicitly and is closed by its Using before mapping
            ' starts. The DataSet is disconnected by then, so the mapping step cannot query the
            ' database.
            Using _cnn As New SqlConnection(DALConn.StringCnn)
                _cnn.Open()
                Using _da As New SqlDataAdapter("Ver_CP_Faturacao_Lista", _cnn)
                    With _da.SelectCommand
                        .CommandType = CommandType.StoredProcedure
                        ' 120 seconds replaces SqlCommand's 30-second default, giving a long code
                        ' list time to finish.
                        .CommandTimeout = 120
                        .Parameters.AddWithValue("@Lista", XMLLista)
                    End With
                    ' Fill adds one DataTable per result set the procedure returns, in order,
                    ' which is the shape ListaFaturacaoCarregarDados receives.
                    _da.Fill(ds)
                End Using
            End Using

            ' All three list methods share this mapper, so every procedure they call must return
            ' result sets in the layout it expects.
            Resultados = ListaFaturacaoCarregarDados(ds)

            Return Resultados
        End Using
    End Function

    ''' <summary>
    ''' Same XML construction and flow as the code-list overload, but it calls
    ''' Ver_CP_Faturacao_Lista_Recolhas. No CommandTimeout is set here, so this call keeps the
    ''' 30-second default.
    ''' </summary>
    Public Function Lista_Faturacao_Recolhas(ByVal Cartas_Porte As List(Of String)) As List(Of clsCartas_Porte)
        Dim Resultados As System.Collections.Generic.List(Of clsCartas_Porte)
        ' Built exactly as in Lista_Faturacao, so both procedures receive the same XML structure
        ' for the same codes.
        Dim XMLLista As String = "<Cartas_Porte><Carta_Porte>" & String.Join("</Carta_Porte><Carta_Porte>", Cartas_Porte.ToArray) & "</Carta_Porte></Cartas_Porte>"

        Using ds As New DataSet
            Using _cnn As New SqlConnection(DALConn.StringCnn)
                _cnn.Open()
                Using _da As New SqlDataAdapter("Ver_CP_Faturacao_Lista_Recolhas", _cnn)
                    With _da.SelectCommand
                        .CommandType = CommandType.StoredProcedure
                        .Parameters.AddWithValue("@Lista", XMLLista)
                    End With
                    ' The result sets must match what ListaFaturacaoCarregarDados reads, just as
                    ' they do for Ver_CP_Faturacao_Lista.
                    _da.Fill(ds)
                End Using
            End Using

            Resultados = ListaFaturacaoCarregarDados(ds)

            Return Resultados
        End Using
    End Function

    ''' <summary>
    ''' Date-range overload. VB picks it over the code-list version by argument types, so callers
    ''' passing two DateTime values land here.
    ''' </summary>
    Public Function Lista_Faturacao(ByVal DataInicio As DateTime, ByVal DataFim As DateTime) As List(Of clsCartas_Porte)
        Dim Resultados As List(Of clsCartas_Porte)
        Using ds As New DataSet
            Using _cnn As New SqlConnection(DALConn.StringCnn)
                _cnn.Open()
                Using _da As New SqlDataAdapter("Ver_CP_Faturacao", _cnn)
                    With _da.SelectCommand
                        .CommandType = CommandType.StoredProcedure
                        .CommandTimeout = 120
                        ' AddWithValue infers the parameter type from the .NET DateTime value, so
                        ' both bounds go to Ver_CP_Faturacao as datetime. Whether each bound is
                        ' inclusive is decided inside the procedure.
                        .Parameters.AddWithValue("@DataInicio", DataInicio)
                        .Parameters.AddWithValue("@DataFim", DataFim)
                    End With
                    _da.Fill(ds)
                End Using
            End Using

            ' The result is built from the same mapper as the code-based lists, so the same
            ' clsCartas_Porte fields are filled whichever overload was called.
            Resultados = ListaFaturacaoCarregarDados(ds)

            Return Resultados
        End Using
    End Function

End Class
