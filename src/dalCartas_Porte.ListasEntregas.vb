' Reads lists of records from the database and turns them into typed lists for callers. Lista runs
' "ver_Cartas_Porte" through DALConn.defaultDB.ExecuteReader and copies each column into a
' clsCartas_Porte by hand. The other four methods each call a SQL Server stored procedure through
' a SqlDataAdapter on their own SqlConnection built from DALConn.StringCnn. They then pass the
' filled table to DALConn.getLista to map it to the result type. The methods share no state other
' than DALConn's settings and can be called in any order, since each opens and disposes its own
' reader or connection.
Imports System.Data.SqlClient
Imports VistaDB
Imports VistaDB.DDA


Partial Public Class dalCartas_Porte
    Inherits dalBase

    ''' <summary>
    ''' Returns one clsCartas_Porte per row read, in reader order; the list is empty when the reader
    ''' is Nothing or returns no rows.
    ''' </summary>
    Public Function Lista() As List(Of Classes.clsCartas_Porte)
        Dim lstRet As New List(Of Classes.clsCartas_Porte)
        ' The Using block disposes the reader when the loop ends or an exception escapes, so the
        ' caller never holds an open reader.
        Using drd = DALConn.defaultDB.ExecuteReader("ver_Cartas_Porte")
            ' A Nothing reader skips the loop instead of throwing, so the caller gets an empty
            ' list rather than an error.
            If drd IsNot Nothing Then
                While drd.Read

                    ' A new object is created for every row, so no list entry shares a reference
                    ' with another.
                    Dim Cll = New Classes.clsCartas_Porte
                    ' IIf evaluates both branches before choosing, so the column is read, and here
                    ' ToString is called, even when the value is DBNull. ID is the only field
                    ' stored as a string; the others are assigned as Object and converted
                    ' implicitly to the property type.
                    Cll.ID = IIf(drd("ID") Is System.DBNull.Value, Nothing, drd("ID").ToString())
                    ' Each field follows the same pattern: DBNull becomes Nothing. If the target
                    ' property is a value type, Nothing becomes that type's default, such as 0 for
                    ' a number or False for a Boolean, so a null column cannot be told apart from
                    ' a stored zero.
                    Cll.Carta_Porte = IIf(drd("Carta_Porte") Is System.DBNull.Value, Nothing, drd("Carta_Porte"))
                    Cll.Serie = IIf(drd("Serie") Is System.DBNull.Value, Nothing, drd("Serie"))
                    Cll.Utilizador = IIf(drd("Utilizador") Is System.DBNull.Value, Nothing, drd("Utilizador"))
                    Cll.Cliente = IIf(drd("Cliente") Is System.DBNull.Value, Nothing, drd("Cliente"))
                    Cll.Servico = IIf(drd("Servico") Is System.DBNull.Value, Nothing, drd("Servico"))
                    Cll.De = IIf(drd("De") Is System.DBNull.Value, Nothing, drd("De"))
                    Cll.NomeRemetente = IIf(drd("NomeRemetente") Is System.DBNull.Value, Nothing, drd("NomeRemetente"))
                    Cll.TelefoneRemetente = IIf(drd("TelefoneRemetente") Is System.DBNull.Value, Nothing, drd("TelefoneRemetente"))
                    Cll.Morada1Remetente = IIf(drd("Morada1Remetente") Is System.DBNull.Value, Nothing, drd("Morada1Remetente"))
                    Cll.Morada2Remetente = IIf(drd("Morada2Remetente") Is System.DBNull.Value, Nothing, drd("Morada2Remetente"))
                    Cll.CodigoPostalRemetente = IIf(drd("CodigoPostalRemetente") Is System.DBNull.Value, Nothing, drd("CodigoPostalRemetente"))
                    Cll.CidadeRemetente = IIf(drd("CidadeRemetente") Is System.DBNull.Value, Nothing, drd("CidadeRemetente"))
                    Cll.PaisRemetente = IIf(drd("PaisRemetente") Is System.DBNull.Value, Nothing, drd("PaisRemetente"))
                    Cll.USA_EstadoRemetente = IIf(drd("USA_EstadoRemetente") Is System.DBNull.Value, Nothing, drd("USA_EstadoRemetente"))
                    Cll.Para = IIf(drd("Para") Is System.DBNull.Value, Nothing, drd("Para"))
                    Cll.NomeDestinatario = IIf(drd("NomeDestinatario") Is System.DBNull.Value, Nothing, drd("NomeDestinatario"))
                    Cll.TelefoneDestinatario = IIf(drd("TelefoneDestinatario") Is System.DBNull.Value, Nothing, drd("TelefoneDestinatario"))
                    Cll.Morada1Destinatario = IIf(drd("Morada1Destinatario") Is System.DBNull.Value, Nothing, drd("Morada1Destinatario"))
                    Cll.Morada2Destinatario = IIf(drd("Morada2Destinatario") Is System.DBNull.Value, Nothing, drd("Morada2Destinatario"))
                    Cll.CodigoPostalDestinatario = IIf(drd("CodigoPostalDestinatario") Is System.DBNull.Value, Nothing, drd("CodigoPostalDestinatario"))
                    Cll.CidadeDestinatario = IIf(drd("CidadeDestinatario") Is System.DBNull.Value, Nothing, drd("CidadeDestinatario"))
                    Cll.PaisDestinatario = IIf(drd("PaisDestinatario") Is System.DBNull.Value, Nothing, drd("PaisDestinatario"))
                    Cll.USA_EstadoDestinatario = IIf(drd("USA_EstadoDestinatario") Is System.DBNull.Value, Nothing, drd("USA_EstadoDestinatario"))
                    Cll.Tipo_Destinatario = IIf(drd("Tipo_Destinatario") Is System.DBNull.Value, Nothing, drd("Tipo_Destinatario"))
                    Cll.Contra_Reembolso = IIf(drd("Contra_Reembolso") Is System.DBNull.Value, Nothing, drd("Contra_Reembolso"))
                    ' Monetary and percentage columns go through the same DBNull-to-Nothing
                    ' conversion, so a null amount arrives as 0 if the property is numeric.
                    Cll.Valor = IIf(drd("Valor") Is System.DBNull.Value, Nothing, drd("Valor"))
                    Cll.Contra_Reembolso_Valor = IIf(drd("Contra_Reembolso_Valor") Is System.DBNull.Value, Nothing, drd("Contra_Reembolso_Valor"))
                    Cll.Contra_Reembolso_Percentagem = IIf(drd("Contra_Reembolso_Percentagem") Is System.DBNull.Value, Nothing, drd("Contra_Reembolso_Percentagem"))
                    Cll.paga_observacoes = IIf(drd("paga_observacoes") Is System.DBNull.Value, Nothing, drd("paga_observacoes"))
                    Cll.Empresa_Externa = IIf(drd("Empresa_Externa") Is System.DBNull.Value, Nothing, drd("Empresa_Externa"))
                    Cll.Num_Carta_Porte_Ext = IIf(drd("Num_Carta_Porte_Ext") Is System.DBNull.Value, Nothing, drd("Num_Carta_Porte_Ext"))
                    Cll.Servico_Ext = IIf(drd("Servico_Ext") Is System.DBNull.Value, Nothing, drd("Servico_Ext"))
                    Cll.Total_Pacotes = IIf(drd("Total_Pacotes") Is System.DBNull.Value, Nothing, drd("Total_Pacotes"))
                    Cll.Total_Kgs = IIf(drd("Total_Kgs") Is System.DBNull.Value, Nothing, drd("Total_Kgs"))
                    Cll.Relacao = IIf(drd("Relacao") Is System.DBNull.Value, Nothing, drd("Relacao"))
                    Cll.Taxa_Combustivel = IIf(drd("Taxa_Combustivel") Is System.DBNull.Value, Nothing, drd("Taxa_Combustivel"))
                    Cll.Taxa_Combustivel_Desconto = IIf(drd("Taxa_Combustivel_Desconto") Is System.DBNull.Value, Nothing, drd("Taxa_Combustivel_Desconto"))
                    Cll.Total = IIf(drd("Total") Is System.DBNull.Value, Nothing, drd("Total"))
                    ' If Data is a Date property, a null column arrives as Date.MinValue, not as
                    ' an empty value.
                    Cll.Data = IIf(drd("Data") Is System.DBNull.Value, Nothing, drd("Data"))
                    Cll.Estado = IIf(drd("Estado") Is System.DBNull.Value, Nothing, drd("Estado"))
                    Cll.Hora_Fecho = IIf(drd("Hora_Fecho") Is System.DBNull.Value, Nothing, drd("Hora_Fecho"))
                    Cll.validacao = IIf(drd("validacao") Is System.DBNull.Value, Nothing, drd("validacao"))
                    Cll.Tipo = IIf(drd("Tipo") Is System.DBNull.Value, Nothing, drd("Tipo"))
                    Cll.Pri_NumDoc = IIf(drd("Pri_NumDoc") Is System.DBNull.Value, Nothing, drd("Pri_NumDoc"))
                    Cll.Pri_TipoDoc = IIf(drd("Pri_TipoDoc") Is System.DBNull.Value, Nothing, drd("Pri_TipoDoc"))
                    Cll.Pri_Serie = IIf(drd("Pri_Serie") Is System.DBNull.Value, Nothing, drd("Pri_Serie"))
                    Cll.Pri_Filial = IIf(drd("Pri_Filial") Is System.DBNull.Value, Nothing, drd("Pri_Filial"))
                    Cll.Filial = IIf(drd("Filial") Is System.DBNull.Value, Nothing, drd("Filial"))
                    Cll.Tipo_Pacote = IIf(drd("Tipo_Pacote") Is System.DBNull.Value, Nothing, drd("Tipo_Pacote"))
                    Cll.Pedido_Documento = IIf(drd("Pedido_Documento") Is System.DBNull.Value, Nothing, drd("Pedido_Documento"))
                    Cll.Pedido_Documento_Observacoes = IIf(drd("Pedido_Documento_Observacoes") Is System.DBNull.Value, Nothing, drd("Pedido_Documento_Observacoes"))
                    Cll.Forma_Irregular = IIf(drd("Forma_Irregular") Is System.DBNull.Value, Nothing, drd("Forma_Irregular"))
                    Cll.Valor_Forma_Irregular = IIf(drd("Valor_Forma_Irregular") Is System.DBNull.Value, Nothing, drd("Valor_Forma_Irregular"))
                    Cll.Seguro = IIf(drd("Seguro") Is System.DBNull.Value, Nothing, drd("Seguro"))
                    Cll.Valor_Mercadoria = IIf(drd("Valor_Mercadoria") Is System.DBNull.Value, Nothing, drd("Valor_Mercadoria"))
                    Cll.Seguro_Valor = IIf(drd("Seguro_Valor") Is System.DBNull.Value, Nothing, drd("Seguro_Valor"))
                    Cll.Seguro_Desconto = IIf(drd("Seguro_Desconto") Is System.DBNull.Value, Nothing, drd("Seguro_Desconto"))
                    Cll.Recolha_Entrega = IIf(drd("Recolha_Entrega") Is System.DBNull.Value, Nothing, drd("Recolha_Entrega"))
                    Cll.Recolha_Pacotes = IIf(drd("Recolha_Pacotes") Is System.DBNull.Value, Nothing, drd("Recolha_Pacotes"))
                    Cll.Servico_Ext = IIf(drd("Servico_Ext") Is System.DBNull.Value, Nothing, drd("Servico_Ext"))

                    ' The object is added only after all columns are copied, so a missing column
                    ' name throws before a partial entry reaches the list.
                    lstRet.Add(Cll)
                End While
            End If
        End Using
        Return lstRet
    End Function
    ''' <summary>
    ''' Calls getEstafetaEntregasCOD filtered by Estafeta and Data, and maps its first result set to
    ''' clsEstafetasEntregasCOD.
    ''' </summary>
    Public Function ListaEntregasCOD(Estafeta As String, Data As Date) As List(Of Classes.clsEstafetasEntregasCOD)
        ' This empty list is replaced by getLista's result below and is only a starting value.
        Dim lstRet As New List(Of Classes.clsEstafetasEntregasCOD)
        Using ds As New DataSet
            Using conn As New SqlConnection(DALConn.StringCnn)
                ' The connection is opened explicitly, so Fill leaves it open, and the Close below
                ' shuts it before the adapter is disposed.
                conn.Open()
                Using da As New SqlDataAdapter("getEstafetaEntregasCOD", conn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    ' AddWithValue takes the SQL type from the .NET value: a String parameter is
                    ' sent as nvarchar and a Date as datetime.
                    da.SelectCommand.Parameters.AddWithValue("@Estafeta", Estafeta)
                    da.SelectCommand.Parameters.AddWithValue("@Data", Data)

                    ' Fill adds one DataTable per result set; the procedure must return at least
                    ' one, because only Tables(0) is read.
                    da.Fill(ds)
                    conn.Close()
                End Using
            End Using
            ' Mapping happens after the connection is closed, since the DataSet holds a
            ' disconnected copy of the rows.
            lstRet = DALConn.getLista(Of Classes.clsEstafetasEntregasCOD)(ds.Tables(0), "")
        End Using

        Return lstRet
    End Function
    Public Function ListaEntregasCODTodos(Data As Date) As List(Of Classes.clsEstafetasEntregasCOD)
        Dim lstRet As New List(Of Classes.clsEstafetasEntregasCOD)
        Using ds As New DataSet
            Using conn As New SqlConnection(DALConn.StringCnn)
                ' Opened explicitly here as well; the Close below and the Using block both release
                ' the connection.
                conn.Open()
                Using da As New SqlDataAdapter("getEstafetaEntregasCODTodos", conn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure

                    ' Data is the only input, so the result depends solely on the date passed.
                    da.SelectCommand.Parameters.AddWithValue("@Data", Data)

                    da.Fill(ds)
                    conn.Close()
                End Using
            End Using
            ' Only the first result table is mapped; any further result sets returned by the
            ' procedure are ignored.
            lstRet = DALConn.getLista(Of Classes.clsEstafetasEntregasCOD)(ds.Tables(0), "")
        End Using

        Return lstRet
    End Function

    ''' <summary>
    ''' Returns every row of getEstafetaEntregasTodasDia for one Estafeta and date, mapped to
    ''' clsEntregasEstafeta.
    ''' </summary>
    Public Function ListaEntregasEstafeta(Estafeta As String, Data As Date) As List(Of Classes.clsEntregasEstafeta)
        Using dt As New DataTable
            Using conn As New SqlConnection(DALConn.StringCnn)
                ' There is no explicit Close; disposing the connection at End Using closes it.
                conn.Open()
                Using da As New SqlDataAdapter("getEstafetaEntregasTodasDia", conn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure

                    da.SelectCommand.Parameters.AddWithValue("@Estafeta", Estafeta)
                    da.SelectCommand.Parameters.AddWithValue("@Data", Data)

                    ' Filling a DataTable rather than a DataSet loads only the first result set
                    ' into it.
                    da.Fill(dt)
                End Using
            End Using
            ' The Return runs inside the Using, so getLista finishes reading the table before dt
            ' is disposed.
            Return DALConn.getLista(Of Classes.clsEntregasEstafeta)(dt, "")
        End Using

    End Function
    ''' <summary>
    ''' Returns the rows of getHistoricoSeguros for one TipologiaCarga between DataInicio and
    ''' DataFim. Whether the range bounds are inclusive is decided by the procedure.
    ''' </summary>
    Public Function ListaHistoricoSeguros(TipologiaCarga As String, DataInicio As Date, DataFim As Date) As List(Of Classes.clsHistoricoSeguro)
        Using dt As New DataTable
            Using conn As New SqlConnection(DALConn.StringCnn)
                conn.Open()
                Using da As New SqlDataAdapter("getHistoricoSeguros", conn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure

                    ' The three parameter names must match the procedure's declared parameters, or
                    ' SQL Server rejects the call.
                    da.SelectCommand.Parameters.AddWithValue("@TipologiaCarga", TipologiaCarga)
                    da.SelectCommand.Parameters.AddWithValue("@DataInicio", DataInicio)
                    da.SelectCommand.Parameters.AddWithValue("@DataFim", DataFim)

                    ' The connection was opened above, so Fill leaves it open until the Using
                    ' block disposes it.
                    da.Fill(dt)
                End Using
            End Using
            ' The second getLista argument is an empty string here, as in the other three calls in
            ' this file.
            Return DALConn.getLista(Of Classes.clsHistoricoSeguro)(dt, "")
        End Using

    End Function

End Class
