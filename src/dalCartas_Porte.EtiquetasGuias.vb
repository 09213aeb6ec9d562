' Runs stored procedures for Carta_Porte records and returns their results either as raw tables or
' as mapped objects. The Etiqueta, Resumo and count methods each run one procedure through
' DAL.DALConn.defaultDB and return only the first table (or the scalar) of its result. Each is
' keyed by a Guid parsed from a string or by number and series, with optional client filtering.
' Lista_Cartas_Porte_N_Ext opens its own SqlConnection, sends a batch of numbers as one XML string
' and maps the first returned table into clsCarta_Porte_Cliente objects. When the second table has
' rows, it calls Lista_Guias once per mapped object, and each of those calls opens another
' connection.
Imports Classes
Imports System.Data.SqlClient

Partial Public Class dalCartas_Porte
    Inherits DAL.dalBase

    ''' <summary>
    ''' Runs ver_Carta_Porte_Etiqueta with the number and series and returns only the first result
    ''' table; any further tables are dropped, and a procedure that returns no result set makes
    ''' Tables(0) throw.
    ''' </summary>
    Public Function Carta_Porte_Etiqueta(ByVal Carta_Porte As Integer, ByVal Serie As String) As DataTable
        Using cmd As Common.DbCommand = DAL.DALConn.defaultDB.GetStoredProcCommand("ver_Carta_Porte_Etiqueta")
            DAL.DALConn.defaultDB.AddInParameter(cmd, "Carta_Porte", DbType.Int32, Carta_Porte)
            DAL.DALConn.defaultDB.AddInParameter(cmd, "Serie", DbType.[String], Serie)
            Dim ds As DataSet = DAL.DALConn.defaultDB.ExecuteDataSet(cmd)
            Return ds.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' Same as the two-argument overload but with an extra Cliente parameter, sent to a separate
    ''' procedure. Overload resolution picks this one only when a String comes first.
    ''' </summary>
    Public Function Carta_Porte_Etiqueta(ByVal Cliente As String, ByVal Carta_Porte As Integer, ByVal Serie As String) As DataTable
        Using cmd As Common.DbCommand = DAL.DALConn.defaultDB.GetStoredProcCommand("ver_Carta_Porte_Etiqueta_Cliente")
            DAL.DALConn.defaultDB.AddInParameter(cmd, "Cliente", DbType.[String], Cliente)
            DAL.DALConn.defaultDB.AddInParameter(cmd, "Carta_Porte", DbType.Int32, Carta_Porte)
            DAL.DALConn.defaultDB.AddInParameter(cmd, "Serie", DbType.[String], Serie)
            Dim ds As DataSet = DAL.DALConn.defaultDB.ExecuteDataSet(cmd)
            Return ds.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' Looks up by Guid instead of number and series. The string is parsed with New Guid, so
    ''' Nothing or a badly formed value throws before any database call is made.
    ''' </summary>
    Public Function Carta_Porte_Etiqueta_ID(ByVal ID As String) As DataTable
        Using cmd As Common.DbCommand = DAL.DALConn.defaultDB.GetStoredProcCommand("ver_Carta_Porte_Etiqueta_ID")
            DAL.DALConn.defaultDB.AddInParameter(cmd, "ID", DbType.Guid, New Guid(ID))
            Dim ds As DataSet = DAL.DALConn.defaultDB.ExecuteDataSet(cmd)
            Return ds.Tables(0)
        End Using
    End Function

    Public Function Carta_Porte_Etiqueta_ID(ByVal Cliente As String, ByVal ID As String) As DataTable
        Using cmd As Common.DbCommand = DAL.DALConn.defaultDB.GetStoredProcCommand("ver_Carta_Porte_Etiqueta_ID_Cliente")
            ' The parameters are added by name, so it does not matter that ID is added before
            ' Cliente, unlike the order of the method's arguments.
            DAL.DALConn.defaultDB.AddInParameter(cmd, "ID", DbType.Guid, New Guid(ID))
            DAL.DALConn.defaultDB.AddInParameter(cmd, "Cliente", DbType.String, Cliente)
            Dim ds As DataSet = DAL.DALConn.defaultDB.ExecuteDataSet(cmd)
            Return ds.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' Resumo lookup by Guid. It uses the same parsing as Carta_Porte_Etiqueta_ID and has the same
    ''' exception on a malformed string.
    ''' </summary>
    Public Function Carta_Porte_Etiqueta_Resumo(ByVal ID As String) As DataTable
        Using cmd As Common.DbCommand = DAL.DALConn.defaultDB.GetStoredProcCommand("ver_Carta_Porte_Etiqueta_Resumo")
            DAL.DALConn.defaultDB.AddInParameter(cmd, "ID", DbType.Guid, New Guid(ID))
            Dim ds As DataSet = DAL.DALConn.defaultDB.ExecuteDataSet(cmd)
            Return ds.Tables(0)
        End Using
    End Function

    Public Function Carta_Porte_Etiqueta_Resumo(ByVal Carta_Porte As Integer, ByVal Serie As String) As DataTable
        Using cmd As Common.DbCommand = DAL.DALConn.defaultDB.GetStoredProcCommand("ver_Carta_Porte_Etiqueta_Resumo_2")
            ' The procedure takes a single combined key: the series followed by the number as
            ' text. For example, Serie "A" and Carta_Porte 123 give "A123". No separator is added,
            ' so "A1" with 23 produces the same key.
            DAL.DALConn.defaultDB.AddInParameter(cmd, "CartaPorte", DbType.[String], Serie & Carta_Porte)
            Dim ds As DataSet = DAL.DALConn.defaultDB.ExecuteDataSet(cmd)
            Return ds.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' Returns a count from ver_numero_cp_abertas for one client.
    ''' </summary>
    Public Function Numero_CP_Abertas(ByVal Cliente As String) As Integer
        Using cmd As Common.DbCommand = DAL.DALConn.defaultDB.GetStoredProcCommand("ver_numero_cp_abertas")
            DAL.DALConn.defaultDB.AddInParameter(cmd, "Cliente", DbType.[String], Cliente)
            ' ExecuteScalar reads the first column of the first row. CInt turns Nothing (no rows)
            ' into 0, but a DBNull value makes CInt throw InvalidCastException.
            Return CInt(DAL.DALConn.defaultDB.ExecuteScalar(cmd))
        End Using
    End Function

    ''' <summary>
    ''' Fetches a batch of records by their numbers for one Empresa and maps each returned row into
    ''' a clsCarta_Porte_Cliente. It returns an empty list whenever the procedure does not produce
    ''' exactly two tables.
    ''' </summary>
    Public Function Lista_Cartas_Porte_N_Ext(ByVal Empresa As String, ByVal Cartas_Porte As List(Of String)) As List(Of clsCarta_Porte_Cliente)
        Dim ds As DataSet
        Dim rows As DataRow

        Dim cartas_ As New List(Of clsCarta_Porte_Cliente)()

        ' The DataSet is shared through ds so it stays alive until the end of this block, which
        ' covers the mapping loop below.
        Using ds_ As New DataSet()
            ds = ds_
            Using connection As New SqlConnection(DAL.DALConn.StringCnn)
                connection.Open()
                Using da As New SqlDataAdapter("Ver_Cartas_Porte_N_Ext", connection)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    ' The timeout is raised to 120 seconds, above the SqlCommand default of 30,
                    ' because a large batch can make the procedure run long.
                    da.SelectCommand.CommandTimeout = 120
                    da.SelectCommand.Parameters.AddWithValue("@Empresa", Empresa)
                    ' Wraps each number in CARTAPORTE tags inside one CARTASPORTE root. For
                    ' example, {"1","2"} gives
                    ' <CARTASPORTE><CARTAPORTE>1</CARTAPORTE><CARTAPORTE>2</CARTAPORTE></CARTASPORTE>.
                    ' An empty list still yields one empty CARTAPORTE element. Values are inserted
                    ' without escaping, so they must not contain markup characters.
                    da.SelectCommand.Parameters.AddWithValue("@CartasPorte", "<CARTASPORTE><CARTAPORTE>" & String.Join("</CARTAPORTE><CARTAPORTE>", Cartas_Porte.ToArray()) & "</CARTAPORTE></CARTASPORTE>")
                    da.Fill(ds)
                End Using
                ' The connection is closed as soon as Fill has finished, so it is not held open
                ' while the rows are mapped.
                connection.Close()
            End Using

            ' Only the two-table shape is accepted. The first table holds the records and the
            ' second is only checked for rows, to decide whether guides are loaded.
            If ds IsNot Nothing AndAlso ds.Tables.Count = 2 Then

                For Each rows In ds.Tables(0).Rows
                    Dim l As New clsCarta_Porte_Cliente()
                    ' ID is stored as text. Every other column keeps its raw database value or
                    ' becomes Nothing when it is DBNull. A column missing from the result makes
                    ' the row indexer throw, which ends the whole call.
                    l.ID = If(rows("ID") Is DBNull.Value, Nothing, rows("ID").ToString())
                    l.Carta_Porte = If(rows("Carta_Porte") Is DBNull.Value, Nothing, rows("Carta_Porte"))
                    l.Serie = If(rows("Serie") Is DBNull.Value, Nothing, rows("Serie"))
                    l.Utilizador = If(rows("Utilizador") Is DBNull.Value, Nothing, rows("Utilizador"))
                    l.Cliente = If(rows("Cliente") Is DBNull.Value, Nothing, rows("Cliente"))
                    l.Servico = If(rows("Servico") Is DBNull.Value, Nothing, rows("Servico"))
                    l.De = If(rows("De") Is DBNull.Value, Nothing, rows("De"))
                    l.NomeRemetente = If(rows("NomeRemetente") Is DBNull.Value, Nothing, rows("NomeRemetente"))
                    l.TelefoneRemetente = If(rows("TelefoneRemetente") Is DBNull.Value, Nothing, rows("TelefoneRemetente"))
                    l.Morada1Remetente = If(rows("Morada1Remetente") Is DBNull.Value, Nothing, rows("Morada1Remetente"))
                    l.Morada2Remetente = If(rows("Morada2Remetente") Is DBNull.Value, Nothing, rows("Morada2Remetente"))
                    l.CodigoPostalRemetente = If(rows("CodigoPostalRemetente") Is DBNull.Value, Nothing, rows("CodigoPostalRemetente"))
                    l.CidadeRemetente = If(rows("CidadeRemetente") Is DBNull.Value, Nothing, rows("CidadeRemetente"))
                    l.PaisRemetente = If(rows("PaisRemetente") Is DBNull.Value, Nothing, rows("PaisRemetente"))
                    l.USA_EstadoRemetente = If(rows("USA_EstadoRemetente") Is DBNull.Value, Nothing, rows("USA_EstadoRemetente"))
                    l.Para = If(rows("Para") Is DBNull.Value, Nothing, rows("Para"))
                    l.NomeDestinatario = If(rows("NomeDestinatario") Is DBNull.Value, Nothing, rows("NomeDestinatario"))
                    l.TelefoneDestinatario = If(rows("TelefoneDestinatario") Is DBNull.Value, Nothing, rows("TelefoneDestinatario"))
                    l.Morada1Destinatario = If(rows("Morada1Destinatario") Is DBNull.Value, Nothing, rows("Morada1Destinatario"))
                    l.Morada2Destinatario = If(rows("Morada2Destinatario") Is DBNull.Value, Nothing, rows("Morada2Destinatario"))
                    l.CodigoPostalDestinatario = If(rows("CodigoPostalDestinatario") Is DBNull.Value, Nothing, rows("CodigoPostalDestinatario"))
                    l.CidadeDestinatario = If(rows("CidadeDestinatario") Is DBNull.Value, Nothing, rows("CidadeDestinatario"))
                    l.PaisDestinatario = If(rows("PaisDestinatario") Is DBNull.Value, Nothing, rows("PaisDestinatario"))
                    l.USA_EstadoDestinatario = If(rows("USA_EstadoDestinatario") Is DBNull.Value, Nothing, rows("USA_EstadoDestinatario"))
                    l.Tipo_Destinatario = If(rows("Tipo_Destinatario") Is DBNull.Value, Nothing, rows("Tipo_Destinatario"))
                    l.Contra_Reembolso = If(rows("Contra_Reembolso") Is DBNull.Value, Nothing, rows("Contra_Reembolso"))
                    l.Valor = If(rows("Valor") Is DBNull.Value, Nothing, rows("Valor"))
                    l.Contra_Reembolso_Valor = If(rows("Contra_Reembolso_Valor") Is DBNull.Value, Nothing, rows("Contra_Reembolso_Valor"))
                    l.Contra_Reembolso_Percentagem = If(rows("Contra_Reembolso_Percentagem") Is DBNull.Value, Nothing, rows("Contra_Reembolso_Percentagem"))
                    l.paga_observacoes = If(rows("paga_observacoes") Is DBNull.Value, Nothing, rows("paga_observacoes"))
                    'COM EMPRESA EXTERNA
                    l.Empresa_Externa = If(rows("Empresa_Externa") Is DBNull.Value, Nothing, rows("Empresa_Externa"))
                    l.Num_Carta_Porte_Ext = If(rows("Num_Carta_Porte_Ext") Is DBNull.Value, Nothing, rows("Num_Carta_Porte_Ext"))
                    l.Servico_Ext = If(rows("Servico_Ext") Is DBNull.Value, Nothing, rows("Servico_Ext"))
                    'FECHO LOTE
                    l.Total_Pacotes = If(rows("Total_Pacotes") Is DBNull.Value, Nothing, rows("Total_Pacotes"))
                    l.Total_Kgs = If(rows("Total_Kgs") Is DBNull.Value, Nothing, rows("Total_Kgs"))
                    l.Relacao = If(rows("Relacao") Is DBNull.Value, Nothing, rows("Relacao"))
                    l.Taxa_Combustivel = If(rows("Taxa_Combustivel") Is DBNull.Value, Nothing, rows("Taxa_Combustivel"))
                    l.Taxa_Combustivel_Desconto = If(rows("Taxa_Combustivel_Desconto") Is DBNull.Value, Nothing, rows("Taxa_Combustivel_Desconto"))
                    l.Total = If(rows("Total") Is DBNull.Value, Nothing, rows("Total"))
                    l.Data = If(rows("Data") Is DBNull.Value, Nothing, rows("Data"))
                    l.Estado = If(rows("Estado") Is DBNull.Value, Nothing, rows("Estado"))
                    l.Hora_Fecho = If(rows("Hora_Fecho") Is DBNull.Value, Nothing, rows("Hora_Fecho"))
                    l.validacao = If(rows("validacao") Is DBNull.Value, Nothing, rows("validacao"))
                    'EXPORTA EXTERNA
                    l.Tipo = If(rows("Tipo") Is DBNull.Value, Nothing, rows("Tipo"))
                    l.Pri_NumDoc = If(rows("Pri_NumDoc") Is DBNull.Value, Nothing, rows("Pri_NumDoc"))
                    l.Pri_TipoDoc = If(rows("Pri_TipoDoc") Is DBNull.Value, Nothing, rows("Pri_TipoDoc"))
                    l.Pri_Serie = If(rows("Pri_Serie") Is DBNull.Value, Nothing, rows("Pri_Serie"))
                    l.Pri_Filial = If(rows("Pri_Filial") Is DBNull.Value, Nothing, rows("Pri_Filial"))
                    l.Tipo_Pacote = If(rows("Tipo_Pacote") Is DBNull.Value, Nothing, rows("Tipo_Pacote"))
                    l.Pedido_Documento = If(rows("Pedido_Documento") Is DBNull.Value, Nothing, rows("Pedido_Documento"))
                    l.Pedido_Documento_Observacoes = If(rows("Pedido_Documento_Observacoes") Is DBNull.Value, Nothing, rows("Pedido_Documento_Observacoes"))
                    'NOVOS
                    l.Forma_Irregular = If(rows("Forma_Irregular") Is DBNull.Value, Nothing, rows("Forma_Irregular")) 'NOVO
                    l.Valor_Forma_Irregular = If(rows("Valor_Forma_Irregular") Is DBNull.Value, Nothing, rows("Valor_Forma_Irregular")) 'NOVO
                    l.Seguro = If(rows("Seguro") Is DBNull.Value, Nothing, rows("Seguro")) 'NOVO
                    l.Valor_Mercadoria = If(rows("Valor_Mercadoria") Is DBNull.Value, Nothing, rows("Valor_Mercadoria"))
                    l.Seguro_Valor = If(rows("Seguro_Valor") Is DBNull.Value, Nothing, rows("Seguro_Valor")) 'NOVO
                    l.Seguro_Desconto = If(rows("Seguro_Desconto") Is DBNull.Value, Nothing, rows("Seguro_Desconto"))
                    l.Recolha_Entrega = If(rows("Recolha_Entrega") Is DBNull.Value, Nothing, rows("Recolha_Entrega")) 'NOVO
                    l.Recolha_Pacotes = If(rows("Recolha_Pacotes") Is DBNull.Value, Nothing, rows("Recolha_Pacotes")) 'NOVO
                    l.Cliente_Nome = If(rows("Cliente_Nome") Is DBNull.Value, Nothing, rows("Cliente_Nome"))
                    l.Cliente_Conta_Faturacao = If(rows("Conta_Faturacao") Is DBNull.Value, Nothing, rows("Conta_Faturacao"))
                    l.Cliente_Seguro_Nacional = If(rows("Desconto_Seguro_Nacional") Is DBNull.Value, Nothing, rows("Desconto_Seguro_Nacional"))
                    l.Cliente_Seguro_Internacional = If(rows("Desconto_Seguro_Internacional") Is DBNull.Value, Nothing, rows("Desconto_Seguro_Internacional"))
                    ' IIf evaluates both branches on every call, so the row value is read even
                    ' when it is DBNull. The result is the same as with If here.
                    l.ReferenciaCliente = IIf(rows("ReferenciaCliente") Is DBNull.Value, Nothing, rows("ReferenciaCliente"))
                    l.Cliente_Pais = IIf(rows("Pais") Is DBNull.Value, Nothing, rows("Pais"))
                    ' Unlike the columns above, these price columns fall back to 0 instead of
                    ' Nothing when the database value is DBNull.
                    l.PrecoManual = IIf(rows("PrecoManual") Is DBNull.Value, 0, rows("PrecoManual"))
                    l.PrecoManualFornecedor = IIf(rows("PrecoManualFornecedor") Is DBNull.Value, 0, rows("PrecoManualFornecedor"))
                    l.PrecoManualTaxaCombustivel = If(rows("PrecoManualTaxaCombustivel") Is DBNull.Value, 0, rows("PrecoManualTaxaCombustivel"))
                    ' These two columns go through the shared DALConn.NullValueString helper
                    ' instead of the inline DBNull check.
                    l.CodigoAT = DALConn.NullValueString(rows("CodigoAT"))
                    l.CentroCustos = DALConn.NullValueString(rows("CentroCustos"))
                    ' Objects are added in the row order of the first table, so the returned list
                    ' keeps the procedure's ordering.
                    cartas_.Add(l)
                Next
                'guias
                If ds.Tables(1).Rows.Count > 0 Then cartas_.ForEach(Sub(l) l.Lista_Guias = Lista_Guias(l.Cliente, l.Carta_Porte, l.Serie))

            End If

        End Using

        ' When the second table had rows, each object's Lista_Guias has been filled by a separate
        ' Lista_Guias call keyed by its Cliente, Carta_Porte and Serie. Otherwise Lista_Guias is
        ' left as the class set it.
        Return cartas_
    End Function

    ''' <summary>
    ''' The guides of one note: the first column of each row that the procedure Lista_Guias returns.
    ''' </summary>
    Public Function Lista_Guias(ByVal Cliente As String, ByVal Carta_Porte As Integer, ByVal Serie As String) As List(Of String)
        ' The DataTable outlives the connection block, so the rows can still be projected after
        ' the connection has been disposed.
        Using dt As New DataTable
            Using connection As New SqlConnection(DALConn.StringCnn)
                connection.Open()
                Using da As New SqlDataAdapter("Lista_Guias", connection)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Cliente", Cliente)
                    da.SelectCommand.Parameters.AddWithValue("@Carta_Porte", Carta_Porte)
                    da.SelectCommand.Parameters.AddWithValue("@Serie", Serie)
                    ' Fill opens no extra connection, because the connection is already open, and
                    ' it leaves the table empty when the procedure returns no rows.
                    da.Fill(dt)
                End Using
            End Using
            ' Takes column 0 of each row as text. A DBNull value becomes an empty string, and no
            ' rows give an empty list rather than Nothing.
            Return dt.AsEnumerable().Select(Function(r) r(0).ToString()).ToList()
        End Using
    End Function

End Class
