' Loads one record from the "ver_Carta_Porte_Validacao" stored procedure into a clsCartas_Porte,
' and writes a batch of clsEtiqueta rows through "Inserir_Carta_Porte_Etiqueta_2". Ficha2 strips
' the last dash-separated part from the number it is given, reads at most one row, and maps each
' column onto a property, turning database nulls into Nothing. Inserir_Etiquetas opens its own
' SqlConnection and sends every item inside a single transaction, so the labels are stored all
' together or not at all. The two methods share no state.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports Classes

Partial Public Class dalCartas_Porte
    Inherits dalBase

    ''' <summary>
    ''' The search value is cut at its last dash before the lookup, so callers may pass either the
    ''' full number or the trimmed one. The result is Nothing when the procedure returns no row.
    ''' </summary>
    Public Function Ficha2(ByVal Carta_Porte As String) As clsCartas_Porte
        ' This stays Nothing unless a row is read, and that is the "not found" result.
        Dim oFicha As clsCartas_Porte = Nothing

        '3-22933-1
        If Carta_Porte.IndexOf("-") <> -1 Then
            ' LastIndexOf cuts only the final part: "3-22933-1" has its last dash at index 7, so
            ' Substring(0, 7) gives "3-22933". A value with no dash is left as it is. A Nothing
            ' argument fails on IndexOf above, so callers must pass a string.
            Carta_Porte = Carta_Porte.Substring(0, Carta_Porte.LastIndexOf("-"))
        End If

        ' The Using blocks dispose the reader before the command when the method leaves, including
        ' when it throws.
        Using oCmd As DbCommand = DALConn.defaultDB.GetStoredProcCommand("ver_Carta_Porte_Validacao")
            DALConn.defaultDB.AddInParameter(oCmd, "Carta_Porte", DbType.String, Carta_Porte)
            Using reader As IDataReader = DALConn.defaultDB.ExecuteReader(oCmd)

                ' The check skips mapping if the provider returns no reader, and the method then
                ' returns Nothing.
                If Not (reader Is Nothing) Then
                    ' Only the first row is mapped. Any further rows the procedure returns are
                    ' ignored.
                    If reader.Read() Then
                        ' Every column read below must exist in the result set. A missing column
                        ' name makes the reader indexer throw, and no partly filled object is
                        ' returned.
                        oFicha = New clsCartas_Porte
                        ' ID is the only column turned into a String. The other columns pass the
                        ' raw value, which is converted late on assignment.
                        oFicha.ID = IIf(reader("ID") Is DBNull.Value, Nothing, reader("ID").ToString)
                        ' IIf evaluates both branches, so each column is read twice. Its Object
                        ' result Nothing becomes the type's default (for example 0 or False) if
                        ' the property is a value type, so a null and a real zero cannot be told
                        ' apart there.
                        oFicha.Carta_Porte = IIf(reader("Carta_Porte") Is DBNull.Value, Nothing, reader("Carta_Porte"))
                        oFicha.Serie = IIf(reader("Serie") Is DBNull.Value, Nothing, reader("Serie"))
                        oFicha.Utilizador = IIf(reader("Utilizador") Is DBNull.Value, Nothing, reader("Utilizador"))
                        oFicha.Cliente = IIf(reader("Cliente") Is DBNull.Value, Nothing, reader("Cliente"))
                        oFicha.Servico = IIf(reader("Servico") Is DBNull.Value, Nothing, reader("Servico"))
                        oFicha.De = IIf(reader("De") Is DBNull.Value, Nothing, reader("De"))
                        oFicha.NomeRemetente = IIf(reader("NomeRemetente") Is DBNull.Value, Nothing, reader("NomeRemetente"))
                        oFicha.TelefoneRemetente = IIf(reader("TelefoneRemetente") Is DBNull.Value, Nothing, reader("TelefoneRemetente"))
                        oFicha.Morada1Remetente = IIf(reader("Morada1Remetente") Is DBNull.Value, Nothing, reader("Morada1Remetente"))
                        oFicha.Morada2Remetente = IIf(reader("Morada2Remetente") Is DBNull.Value, Nothing, reader("Morada2Remetente"))
                        oFicha.CodigoPostalRemetente = IIf(reader("CodigoPostalRemetente") Is DBNull.Value, Nothing, reader("CodigoPostalRemetente"))
                        oFicha.CidadeRemetente = IIf(reader("CidadeRemetente") Is DBNull.Value, Nothing, reader("CidadeRemetente"))
                        oFicha.PaisRemetente = IIf(reader("PaisRemetente") Is DBNull.Value, Nothing, reader("PaisRemetente"))
                        oFicha.USA_EstadoRemetente = IIf(reader("USA_EstadoRemetente") Is DBNull.Value, Nothing, reader("USA_EstadoRemetente"))
                        oFicha.Para = IIf(reader("Para") Is DBNull.Value, Nothing, reader("Para"))
                        oFicha.NomeDestinatario = IIf(reader("NomeDestinatario") Is DBNull.Value, Nothing, reader("NomeDestinatario"))
                        oFicha.TelefoneDestinatario = IIf(reader("TelefoneDestinatario") Is DBNull.Value, Nothing, reader("TelefoneDestinatario"))
                        oFicha.Morada1Destinatario = IIf(reader("Morada1Destinatario") Is DBNull.Value, Nothing, reader("Morada1Destinatario"))
                        oFicha.Morada2Destinatario = IIf(reader("Morada2Destinatario") Is DBNull.Value, Nothing, reader("Morada2Destinatario"))
                        oFicha.CodigoPostalDestinatario = IIf(reader("CodigoPostalDestinatario") Is DBNull.Value, Nothing, reader("CodigoPostalDestinatario"))
                        oFicha.CidadeDestinatario = IIf(reader("CidadeDestinatario") Is DBNull.Value, Nothing, reader("CidadeDestinatario"))
                        oFicha.PaisDestinatario = IIf(reader("PaisDestinatario") Is DBNull.Value, Nothing, reader("PaisDestinatario"))
                        oFicha.USA_EstadoDestinatario = IIf(reader("USA_EstadoDestinatario") Is DBNull.Value, Nothing, reader("USA_EstadoDestinatario"))
                        oFicha.Tipo_Destinatario = IIf(reader("Tipo_Destinatario") Is DBNull.Value, Nothing, reader("Tipo_Destinatario"))
                        oFicha.Contra_Reembolso = IIf(reader("Contra_Reembolso") Is DBNull.Value, Nothing, reader("Contra_Reembolso"))
                        oFicha.Valor = IIf(reader("Valor") Is DBNull.Value, Nothing, reader("Valor"))
                        oFicha.Contra_Reembolso_Valor = IIf(reader("Contra_Reembolso_Valor") Is DBNull.Value, Nothing, reader("Contra_Reembolso_Valor"))
                        oFicha.Contra_Reembolso_Percentagem = IIf(reader("Contra_Reembolso_Percentagem") Is DBNull.Value, Nothing, reader("Contra_Reembolso_Percentagem"))
                        oFicha.paga_observacoes = IIf(reader("paga_observacoes") Is DBNull.Value, Nothing, reader("paga_observacoes"))
                        oFicha.Empresa_Externa = IIf(reader("Empresa_Externa") Is DBNull.Value, Nothing, reader("Empresa_Externa"))
                        oFicha.Num_Carta_Porte_Ext = IIf(reader("Num_Carta_Porte_Ext") Is DBNull.Value, Nothing, reader("Num_Carta_Porte_Ext"))
                        oFicha.Servico_Ext = IIf(reader("Servico_Ext") Is DBNull.Value, Nothing, reader("Servico_Ext"))
                        oFicha.Total_Pacotes = IIf(reader("Total_Pacotes") Is DBNull.Value, Nothing, reader("Total_Pacotes"))
                        oFicha.Total_Kgs = IIf(reader("Total_Kgs") Is DBNull.Value, Nothing, reader("Total_Kgs"))
                        oFicha.Relacao = IIf(reader("Relacao") Is DBNull.Value, Nothing, reader("Relacao"))
                        oFicha.Taxa_Combustivel = IIf(reader("Taxa_Combustivel") Is DBNull.Value, Nothing, reader("Taxa_Combustivel"))
                        oFicha.Taxa_Combustivel_Desconto = IIf(reader("Taxa_Combustivel_Desconto") Is DBNull.Value, Nothing, reader("Taxa_Combustivel_Desconto"))
                        oFicha.Total = IIf(reader("Total") Is DBNull.Value, Nothing, reader("Total"))
                        oFicha.Data = IIf(reader("Data") Is DBNull.Value, Nothing, reader("Data"))
                        oFicha.Estado = IIf(reader("Estado") Is DBNull.Value, Nothing, reader("Estado"))
                        oFicha.Hora_Fecho = IIf(reader("Hora_Fecho") Is DBNull.Value, Nothing, reader("Hora_Fecho"))
                        oFicha.validacao = IIf(reader("validacao") Is DBNull.Value, Nothing, reader("validacao"))
                        oFicha.Tipo = IIf(reader("Tipo") Is DBNull.Value, Nothing, reader("Tipo"))
                        oFicha.Pri_NumDoc = IIf(reader("Pri_NumDoc") Is DBNull.Value, Nothing, reader("Pri_NumDoc"))
                        oFicha.Pri_TipoDoc = IIf(reader("Pri_TipoDoc") Is DBNull.Value, Nothing, reader("Pri_TipoDoc"))
                        oFicha.Pri_Serie = IIf(reader("Pri_Serie") Is DBNull.Value, Nothing, reader("Pri_Serie"))
                        oFicha.Pri_Filial = IIf(reader("Pri_Filial") Is DBNull.Value, Nothing, reader("Pri_Filial"))
                        oFicha.Tipo_Pacote = IIf(reader("Tipo_Pacote") Is DBNull.Value, Nothing, reader("Tipo_Pacote"))
                        oFicha.Pedido_Documento = IIf(reader("Pedido_Documento") Is DBNull.Value, Nothing, reader("Pedido_Documento"))
                        oFicha.Pedido_Documento_Observacoes = IIf(reader("Pedido_Documento_Observacoes") Is DBNull.Value, Nothing, reader("Pedido_Documento_Observacoes"))
                        oFicha.Forma_Irregular = IIf(reader("Forma_Irregular") Is DBNull.Value, Nothing, reader("Forma_Irregular"))
                        oFicha.Valor_Forma_Irregular = IIf(reader("Valor_Forma_Irregular") Is DBNull.Value, Nothing, reader("Valor_Forma_Irregular"))
                        oFicha.Seguro = IIf(reader("Seguro") Is DBNull.Value, Nothing, reader("Seguro"))
                        oFicha.Valor_Mercadoria = IIf(reader("Valor_Mercadoria") Is DBNull.Value, Nothing, reader("Valor_Mercadoria"))
                        oFicha.Seguro_Valor = IIf(reader("Seguro_Valor") Is DBNull.Value, Nothing, reader("Seguro_Valor"))
                        oFicha.Seguro_Desconto = IIf(reader("Seguro_Desconto") Is DBNull.Value, Nothing, reader("Seguro_Desconto"))
                        oFicha.Recolha_Entrega = IIf(reader("Recolha_Entrega") Is DBNull.Value, Nothing, reader("Recolha_Entrega"))
                        oFicha.Recolha_Pacotes = IIf(reader("Recolha_Pacotes") Is DBNull.Value, Nothing, reader("Recolha_Pacotes"))
                        oFicha.EmailRemetente = IIf(reader("EmailRemetente") Is DBNull.Value, Nothing, reader("EmailRemetente"))
                        oFicha.EmailDestinatario = IIf(reader("EmailDestinatario") Is DBNull.Value, Nothing, reader("EmailDestinatario"))
                        oFicha.ReferenciaCliente = IIf(reader("ReferenciaCliente") Is DBNull.Value, Nothing, reader("ReferenciaCliente"))
                        oFicha.AgenciaEnvialia = IIf(reader("AgenciaEnvialia") Is DBNull.Value, Nothing, reader("AgenciaEnvialia"))
                        oFicha.AgenciaTipsa = IIf(reader("AgenciaTipsa") Is DBNull.Value, Nothing, reader("AgenciaTipsa"))
                        oFicha.AgenciaSV = IIf(reader("AgenciaSV") Is DBNull.Value, Nothing, reader("AgenciaSV"))
                        oFicha.ContaTerceirosCodigoPostal = IIf(reader("ContaTerceirosCodigoPostal") Is DBNull.Value, Nothing, reader("ContaTerceirosCodigoPostal"))
                        oFicha.ContaTerceirosPais = IIf(reader("ContaTerceirosPais") Is DBNull.Value, Nothing, reader("ContaTerceirosPais"))
                        oFicha.DataEntregaInicial = IIf(reader("DataEntregaInicial") Is DBNull.Value, Nothing, reader("DataEntregaInicial"))
                        oFicha.DataEntregaFinal = IIf(reader("DataEntregaFinal") Is DBNull.Value, Nothing, reader("DataEntregaFinal"))
                        oFicha.UPSCustosExpedicao = IIf(reader("UPSCustosExpedicao") Is DBNull.Value, Nothing, reader("UPSCustosExpedicao"))
                        ' CodigoAT and CentroCustos go through DALConn.NullValueString instead of
                        ' the IIf pattern, so their null handling is whatever that helper does.
                        oFicha.CodigoAT = DALConn.NullValueString(reader("CodigoAT"))
                        oFicha.CentroCustos = DALConn.NullValueString(reader("CentroCustos"))
                    End If
                End If
            End Using
        End Using

        Return oFicha
    End Function

    ''' <summary>
    ''' Every item is inserted on one connection and in one transaction. An empty list still opens
    ''' and commits a transaction with no rows, and a Nothing list throws at the loop before
    ''' anything is sent.
    ''' </summary>
    Public Sub Inserir_Etiquetas(lista As List(Of clsEtiqueta))
        Using cn As New SqlConnection(DALConn.StringCnn)
            cn.Open()
            ' Disposing the transaction without a Commit rolls it back. So if any insert throws,
            ' none of the earlier inserts in this call are kept.
            Using tran As SqlTransaction = cn.BeginTransaction

                For Each item In lista
                    ' The command must be given tran: SqlClient refuses to run a command on a
                    ' connection with a pending local transaction unless the command is enlisted
                    ' in it. Each item gets a new command, so parameters never carry over between
                    ' items.
                    Using cmd As New SqlCommand("Inserir_Carta_Porte_Etiqueta_2", cn, tran)
                        cmd.CommandType = System.Data.CommandType.StoredProcedure

                        ' The procedure's @Carta_Porte_ID parameter is filled from the item's
                        ' Carta_Porte property, so the value must be whatever that key expects.
                        ' AddWithValue infers each SQL type from the value DALConn.NullValueDB
                        ' returns.
                        cmd.Parameters.AddWithValue("@Carta_Porte_ID", DALConn.NullValueDB(item.Carta_Porte))
                        cmd.Parameters.AddWithValue("@Pacote", DALConn.NullValueDB(item.Pacote))
                        cmd.Parameters.AddWithValue("@Etiqueta", DALConn.NullValueDB(item.Etiqueta))
                        cmd.Parameters.AddWithValue("@Carta_Porte_Ext", DALConn.NullValueDB(item.Carta_Porte_Ext))
                        cmd.Parameters.AddWithValue("@Tipo", DALConn.NullValueDB(item.Tipo))

                        ' Inserts run one by one in list order. Because of the transaction, rows
                        ' written earlier in the loop are visible to later calls on this
                        ' connection.
                        cmd.ExecuteNonQuery()
                    End Using
                Next

                ' Commit is reached only after every ExecuteNonQuery has succeeded, and it makes
                ' the whole batch permanent at once.
                tran.Commit()
            End Using
        End Using
    End Sub

End Class
