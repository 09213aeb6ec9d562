' Loads one clsCartas_Porte record by its identifier, as part of the dalCartas_Porte data-access
' class. Ficha opens a connection with DALConn.StringCnn, runs the ver_Carta_Porte_ID stored
' procedure, and lets a data adapter fill a DataSet with every result set the procedure returns.
' Once the connection is closed, the disconnected tables are mapped: the first row of the first
' table supplies the scalar fields, and the next three tables feed Pacotes, Estados and
' AccessPointMorada through the DALConn helpers. No state is kept between calls, so each call
' makes a fresh round trip to the database.
Imports Classes

Partial Public Class dalCartas_Porte
    Inherits dalBase

    ''' <summary>
    ''' Returns Nothing when the procedure yields no header row, otherwise a populated object. ID
    ''' must be in a format New Guid accepts, such as 32 hex digits with or without hyphens or
    ''' braces. Anything else, including Nothing, throws before the procedure is executed. No
    ''' exceptions are caught here, so conversion and database errors reach the caller.
    ''' </summary>
    Public Function Ficha(ByVal ID As String) As clsCartas_Porte
        ' Stays Nothing unless the result-set check below passes, which is how a missing record is
        ' reported to the caller.
        Dim oReg As clsCartas_Porte = Nothing
        ''create a dataset
        Using ds As New DataSet()
            ''open a connection 
            Using SQLConn As New SqlClient.SqlConnection(DALConn.StringCnn)
                ''open connection to db
                SQLConn.Open()
                ''call the SPROC to populate table
                Using SQLDa As New SqlClient.SqlDataAdapter("ver_Carta_Porte_ID", SQLConn)
                    ' With CommandType set to StoredProcedure, the adapter treats the command text
                    ' as a procedure name rather than as SQL text, and binds @ID by name.
                    SQLDa.SelectCommand.CommandType = CommandType.StoredProcedure
                    ' The string is turned into a Guid here so the parameter goes out as a
                    ' uniqueidentifier. AddWithValue infers the SQL type from the .NET value, so
                    ' passing the raw string would send text instead.
                    SQLDa.SelectCommand.Parameters.AddWithValue("@ID", New Guid(ID))
                    ' Fill adds one DataTable per result set, in the order the procedure returns
                    ' them. The mapping below depends on that order: header first, then packages,
                    ' states and the access-point address.
                    SQLDa.Fill(ds)
                End Using
            End Using
            ' The DataSet is disconnected, so its tables can still be read after the connection
            ' and adapter have been disposed. A record is built only when there are more than one
            ' table and the first table has a row. An empty first table makes the method return
            ' Nothing.
            If ds IsNot Nothing AndAlso ds.Tables.Count > 1 AndAlso ds.Tables(0).Rows.Count > 0 Then
                oReg = New clsCartas_Porte()
                ' Table 1 fills Pacotes, table 2 fills Estados and table 3 fills
                ' AccessPointMorada. The header row in table 0 is mapped afterwards.
                oReg.Pacotes = DALConn.getLista(Of clsCP_Pacotes)(ds.Tables(1), "")
                oReg.Estados = DALConn.getLista(Of clsCP_Estados)(ds.Tables(2), "")
                oReg.AccessPointMorada = DALConn.getFicha(Of clsMorada)(ds.Tables(3), "")
                ' Only the first row of the header table is read, and any further rows are
                ' ignored. Each access by column name throws ArgumentException if the procedure no
                ' longer returns that column.
                With ds.Tables(0).Rows(0)
                    ' ID and CartaPorte are converted with ToString, so a uniqueidentifier or
                    ' numeric column arrives as its text form. A DBNull column gives Nothing.
                    oReg.ID = If(.Item("ID") Is DBNull.Value, Nothing, .Item("ID").ToString)
                    oReg.CartaPorte = If(.Item("CartaPorte") Is DBNull.Value, Nothing, .Item("CartaPorte").ToString)
                    ' From here most columns follow one pattern: DBNull becomes Nothing, and any
                    ' other value is assigned as a raw Object and converted implicitly to the
                    ' property's type. When the property is a value type, Nothing turns into that
                    ' type's default, for example 0 for a numeric property or False for a Boolean.
                    ' A null column and a zero column therefore look the same afterwards. A value
                    ' that cannot be converted to the property's type throws InvalidCastException.
                    oReg.Carta_Porte = If(.Item("Carta_Porte") Is DBNull.Value, Nothing, .Item("Carta_Porte"))
                    oReg.Serie = If(.Item("Serie") Is DBNull.Value, Nothing, .Item("Serie"))
                    oReg.Utilizador = If(.Item("Utilizador") Is DBNull.Value, Nothing, .Item("Utilizador"))
                    oReg.Cliente = If(.Item("Cliente") Is DBNull.Value, Nothing, .Item("Cliente"))
                    oReg.Servico = If(.Item("Servico") Is DBNull.Value, Nothing, .Item("Servico"))
                    oReg.De = If(.Item("De") Is DBNull.Value, Nothing, .Item("De"))
                    oReg.NomeRemetente = If(.Item("NomeRemetente") Is DBNull.Value, Nothing, .Item("NomeRemetente"))
                    oReg.TelefoneRemetente = If(.Item("TelefoneRemetente") Is DBNull.Value, Nothing, .Item("TelefoneRemetente"))
                    oReg.Morada1Remetente = If(.Item("Morada1Remetente") Is DBNull.Value, Nothing, .Item("Morada1Remetente"))
                    oReg.Morada2Remetente = If(.Item("Morada2Remetente") Is DBNull.Value, Nothing, .Item("Morada2Remetente"))
                    oReg.CodigoPostalRemetente = If(.Item("CodigoPostalRemetente") Is DBNull.Value, Nothing, .Item("CodigoPostalRemetente"))
                    oReg.CidadeRemetente = If(.Item("CidadeRemetente") Is DBNull.Value, Nothing, .Item("CidadeRemetente"))
                    oReg.PaisRemetente = If(.Item("PaisRemetente") Is DBNull.Value, Nothing, .Item("PaisRemetente"))
                    oReg.USA_EstadoRemetente = If(.Item("USA_EstadoRemetente") Is DBNull.Value, Nothing, .Item("USA_EstadoRemetente"))
                    oReg.Para = If(.Item("Para") Is DBNull.Value, Nothing, .Item("Para"))
                    oReg.NomeDestinatario = If(.Item("NomeDestinatario") Is DBNull.Value, Nothing, .Item("NomeDestinatario"))
                    oReg.TelefoneDestinatario = If(.Item("TelefoneDestinatario") Is DBNull.Value, Nothing, .Item("TelefoneDestinatario"))
                    oReg.Morada1Destinatario = If(.Item("Morada1Destinatario") Is DBNull.Value, Nothing, .Item("Morada1Destinatario"))
                    oReg.Morada2Destinatario = If(.Item("Morada2Destinatario") Is DBNull.Value, Nothing, .Item("Morada2Destinatario"))
                    oReg.CodigoPostalDestinatario = If(.Item("CodigoPostalDestinatario") Is DBNull.Value, Nothing, .Item("CodigoPostalDestinatario"))
                    oReg.CidadeDestinatario = If(.Item("CidadeDestinatario") Is DBNull.Value, Nothing, .Item("CidadeDestinatario"))
                    oReg.PaisDestinatario = If(.Item("PaisDestinatario") Is DBNull.Value, Nothing, .Item("PaisDestinatario"))
                    oReg.USA_EstadoDestinatario = If(.Item("USA_EstadoDestinatario") Is DBNull.Value, Nothing, .Item("USA_EstadoDestinatario"))
                    oReg.Tipo_Destinatario = If(.Item("Tipo_Destinatario") Is DBNull.Value, Nothing, .Item("Tipo_Destinatario"))
                    oReg.Contra_Reembolso = If(.Item("Contra_Reembolso") Is DBNull.Value, Nothing, .Item("Contra_Reembolso"))
                    oReg.Valor = If(.Item("Valor") Is DBNull.Value, Nothing, .Item("Valor"))
                    oReg.Contra_Reembolso_Valor = If(.Item("Contra_Reembolso_Valor") Is DBNull.Value, Nothing, .Item("Contra_Reembolso_Valor"))
                    oReg.Contra_Reembolso_Percentagem = If(.Item("Contra_Reembolso_Percentagem") Is DBNull.Value, Nothing, .Item("Contra_Reembolso_Percentagem"))
                    oReg.paga_observacoes = If(.Item("paga_observacoes") Is DBNull.Value, Nothing, .Item("paga_observacoes"))
                    oReg.Empresa_Externa = If(.Item("Empresa_Externa") Is DBNull.Value, Nothing, .Item("Empresa_Externa"))
                    oReg.Num_Carta_Porte_Ext = If(.Item("Num_Carta_Porte_Ext") Is DBNull.Value, Nothing, .Item("Num_Carta_Porte_Ext"))
                    oReg.Servico_Ext = If(.Item("Servico_Ext") Is DBNull.Value, Nothing, .Item("Servico_Ext"))
                    oReg.Total_Pacotes = If(.Item("Total_Pacotes") Is DBNull.Value, Nothing, .Item("Total_Pacotes"))
                    oReg.Total_Kgs = If(.Item("Total_Kgs") Is DBNull.Value, Nothing, .Item("Total_Kgs"))
                    oReg.Relacao = If(.Item("Relacao") Is DBNull.Value, Nothing, .Item("Relacao"))
                    oReg.Taxa_Combustivel = If(.Item("Taxa_Combustivel") Is DBNull.Value, Nothing, .Item("Taxa_Combustivel"))
                    oReg.Taxa_Combustivel_Desconto = If(.Item("Taxa_Combustivel_Desconto") Is DBNull.Value, Nothing, .Item("Taxa_Combustivel_Desconto"))
                    oReg.Total = If(.Item("Total") Is DBNull.Value, Nothing, .Item("Total"))
                    oReg.Data = If(.Item("Data") Is DBNull.Value, Nothing, .Item("Data"))
                    oReg.Estado = If(.Item("Estado") Is DBNull.Value, Nothing, .Item("Estado"))
                    oReg.Hora_Fecho = If(.Item("Hora_Fecho") Is DBNull.Value, Nothing, .Item("Hora_Fecho"))
                    oReg.validacao = If(.Item("validacao") Is DBNull.Value, Nothing, .Item("validacao"))
                    oReg.Tipo = If(.Item("Tipo") Is DBNull.Value, Nothing, .Item("Tipo"))
                    oReg.Pri_NumDoc = If(.Item("Pri_NumDoc") Is DBNull.Value, Nothing, .Item("Pri_NumDoc"))
                    oReg.Pri_TipoDoc = If(.Item("Pri_TipoDoc") Is DBNull.Value, Nothing, .Item("Pri_TipoDoc"))
                    oReg.Pri_Serie = If(.Item("Pri_Serie") Is DBNull.Value, Nothing, .Item("Pri_Serie"))
                    oReg.Pri_Filial = If(.Item("Pri_Filial") Is DBNull.Value, Nothing, .Item("Pri_Filial"))
                    oReg.Tipo_Pacote = If(.Item("Tipo_Pacote") Is DBNull.Value, Nothing, .Item("Tipo_Pacote"))
                    oReg.Pedido_Documento = If(.Item("Pedido_Documento") Is DBNull.Value, Nothing, .Item("Pedido_Documento"))
                    oReg.Pedido_Documento_Observacoes = If(.Item("Pedido_Documento_Observacoes") Is DBNull.Value, Nothing, .Item("Pedido_Documento_Observacoes"))
                    oReg.Forma_Irregular = If(.Item("Forma_Irregular") Is DBNull.Value, Nothing, .Item("Forma_Irregular"))
                    oReg.Valor_Forma_Irregular = If(.Item("Valor_Forma_Irregular") Is DBNull.Value, Nothing, .Item("Valor_Forma_Irregular"))

                    oReg.Seguro = If(.Item("Seguro") Is DBNull.Value, Nothing, .Item("Seguro"))
                    oReg.Valor_Mercadoria = If(.Item("Valor_Mercadoria") Is DBNull.Value, Nothing, .Item("Valor_Mercadoria"))
                    oReg.Seguro_Valor = If(.Item("Seguro_Valor") Is DBNull.Value, Nothing, .Item("Seguro_Valor"))
                    oReg.Seguro_Desconto = If(.Item("Seguro_Desconto") Is DBNull.Value, Nothing, .Item("Seguro_Desconto"))
                    oReg.Prova_Entrega = If(.Item("Prova_Entrega") Is DBNull.Value, Nothing, .Item("Prova_Entrega"))
                    oReg.DAC = If(.Item("DAC") Is DBNull.Value, Nothing, .Item("DAC"))
                    oReg.Recolha_Entrega = If(.Item("Recolha_Entrega") Is DBNull.Value, Nothing, .Item("Recolha_Entrega"))
                    oReg.Recolha_Pacotes = If(.Item("Recolha_Pacotes") Is DBNull.Value, Nothing, .Item("Recolha_Pacotes"))
                    oReg.EmailRemetente = If(.Item("EmailRemetente") Is DBNull.Value, Nothing, .Item("EmailRemetente"))
                    oReg.EmailDestinatario = If(.Item("EmailDestinatario") Is DBNull.Value, Nothing, .Item("EmailDestinatario"))
                    oReg.ReferenciaCliente = If(.Item("ReferenciaCliente") Is DBNull.Value, Nothing, .Item("ReferenciaCliente"))
                    ' Two columns break the pattern by using a fallback instead of Nothing. A null
                    ' PagamentoPortes becomes PagamentoPortesTipo.Origem, and a null
                    ' EntregaSabado, two lines below, becomes False.
                    oReg.PagamentoPortes = If(.Item("PagamentoPortes") Is DBNull.Value, PagamentoPortesTipo.Origem, .Item("PagamentoPortes"))
                    oReg.ContaTerceiros = If(.Item("ContaTerceiros") Is DBNull.Value, Nothing, .Item("ContaTerceiros"))
                    oReg.EntregaSabado = If(.Item("EntregaSabado") Is DBNull.Value, False, .Item("EntregaSabado"))
                    oReg.AgenciaEnvialia = If(.Item("AgenciaEnvialia") Is DBNull.Value, Nothing, .Item("AgenciaEnvialia"))
                    oReg.AgenciaTipsa = If(.Item("AgenciaTipsa") Is DBNull.Value, Nothing, .Item("AgenciaTipsa"))
                    oReg.AgenciaSV = If(.Item("AgenciaSV") Is DBNull.Value, Nothing, .Item("AgenciaSV"))
                    oReg.ContaTerceirosCodigoPostal = If(.Item("ContaTerceirosCodigoPostal") Is DBNull.Value, Nothing, .Item("ContaTerceirosCodigoPostal"))
                    oReg.ContaTerceirosPais = If(.Item("ContaTerceirosPais") Is DBNull.Value, Nothing, .Item("ContaTerceirosPais"))
                    oReg.PagamentoDespesasAlfandegarias = If(.Item("PagamentoDespesasAlfandegarias") Is DBNull.Value, Nothing, .Item("PagamentoDespesasAlfandegarias"))
                    oReg.PagamentoDespesasAlfandegariasConta = If(.Item("PagamentoDespesasAlfandegariasConta") Is DBNull.Value, Nothing, .Item("PagamentoDespesasAlfandegariasConta"))
                    oReg.PagamentoDespesasAlfandegariasCodigoPostal = If(.Item("PagamentoDespesasAlfandegariasCodigoPostal") Is DBNull.Value, Nothing, .Item("PagamentoDespesasAlfandegariasCodigoPostal"))
                    oReg.PagamentoDespesasAlfandegariasPais = If(.Item("PagamentoDespesasAlfandegariasPais") Is DBNull.Value, Nothing, .Item("PagamentoDespesasAlfandegariasPais"))

                    ' These columns go through DAL.DALConn.NullValue instead of the inline DBNull
                    ' test. Whatever null handling that helper applies decides what these
                    ' properties receive.
                    oReg.DataEntregaInicial = DAL.DALConn.NullValue(.Item("DataEntregaInicial"))
                    oReg.DataEntregaFinal = DAL.DALConn.NullValue(.Item("DataEntregaFinal"))
                    oReg.GoExpressAccountCode = DAL.DALConn.NullValue(.Item("GoExpressAccountCode"))

                    oReg.CTTExpressoAuthenticationID = DAL.DALConn.NullValue(.Item("CTTExpressoAuthenticationID"))
                    oReg.CTTExpressoClientId = DAL.DALConn.NullValue(.Item("CTTExpressoClientId"))
                    oReg.CTTExpressoContractId = DAL.DALConn.NullValue(.Item("CTTExpressoContractId"))
                    oReg.CTTExpressoUserId = DAL.DALConn.NullValue(.Item("CTTExpressoUserId"))
                    oReg.CobrancaDinheiro = DAL.DALConn.NullValue(.Item("CobrancaDinheiro"))
                    oReg.FilialDestino = DAL.DALConn.NullValue(.Item("FilialDestino"))

                    oReg.Filial = DAL.DALConn.NullValue(.Item("Filial"))

                    ' The collection columns, from CartaPorteRecolha through DataRecolhaFinal2,
                    ' return to the inline DBNull-to-Nothing pattern. A null date column therefore
                    ' leaves a Date property at its default value.
                    oReg.CartaPorteRecolha = If(.Item("CartaPorteRecolha") Is DBNull.Value, Nothing, .Item("CartaPorteRecolha"))
                    oReg.N_Recolha = If(.Item("N_Recolha") Is DBNull.Value, Nothing, .Item("N_Recolha"))
                    oReg.Data_Recolha = If(.Item("Data_Recolha") Is DBNull.Value, Nothing, .Item("Data_Recolha"))
                    oReg.DataRecolhaFinal = If(.Item("DataRecolhaFinal") Is DBNull.Value, Nothing, .Item("DataRecolhaFinal"))
                    oReg.DataRecolhaInicial2 = If(.Item("DataRecolhaInicial2") Is DBNull.Value, Nothing, .Item("DataRecolhaInicial2"))
                    oReg.DataRecolhaFinal2 = If(.Item("DataRecolhaFinal2") Is DBNull.Value, Nothing, .Item("DataRecolhaFinal2"))
                    ' UPSCustosExpedicao is assigned straight from the row without a DBNull test.
                    ' The property receives whatever object the column holds, DBNull.Value
                    ' included.
                    oReg.UPSCustosExpedicao = .Item("UPSCustosExpedicao")
                    ' CodigoAT and CentroCustos use DALConn.NullValueString rather than NullValue,
                    ' so their null handling is whatever that helper defines for strings.
                    oReg.CodigoAT = DALConn.NullValueString(.Item("CodigoAT"))

                    oReg.CentroCustos = DALConn.NullValueString(.Item("CentroCustos"))
                    ' AccessPointID and AccessPointMoradaID go through NullValue like the block
                    ' above. AccessPointMoradaID sits alongside the AccessPointMorada object that
                    ' was already loaded from table 3.
                    oReg.AccessPointID = DALConn.NullValue(.Item("AccessPointID"))
                    oReg.AccessPointMoradaID = DAL.DALConn.NullValue(.Item("AccessPointMoradaID"))


                End With
            End If
        End Using
        ' Nothing here means no header row was found, so callers must test the result before using
        ' it.
        Return oReg
    End Function

End Class
