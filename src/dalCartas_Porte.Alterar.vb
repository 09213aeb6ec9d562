' Saves changes to an existing carta de porte by calling the Alterar_Carta_Porte stored procedure.
' Alterar can first write a serialized snapshot of the object to an XML file in PastaXML. It then
' opens one connection and transaction and refreshes derived values on the object: the ratio and
' fuel rate from Servico_Ficha, the prices through Calcular_Precos, and the package count. When an
' access point is set, its address is saved through dalMoradas on the same transaction. The
' procedure receives every field plus the package list as one XML string, and the work commits
' only if all steps succeed.
Imports System.Data.SqlClient
Imports System.IO
Imports Transportes.Global.Common.TextFormat
Imports Classes
Imports Transportes.Global.Common

Partial Public Class dalCartas_Porte
    Inherits dalBase

#Region "Alterar"
    Public Sub Alterar(ByVal umaCarta_Porte As clsCartas_Porte, ByVal Operador As String)

        ' The snapshot is written before the connection opens, so it stays on disk even when the
        ' database update later fails. For Serie "A", Carta_Porte 123 and Operador "op1", the file
        ' name is "A123-<new guid>-op1.xml". The fresh Guid keeps repeated saves of the same
        ' document from overwriting each other.
        If Not String.IsNullOrEmpty(PastaXML) Then
            EscreverXML(Path.Combine(PastaXML, $"{umaCarta_Porte.Serie}{umaCarta_Porte.Carta_Porte}-{Guid.NewGuid()}-{Operador}.xml"), TextFormatHelper.SerializeObject(umaCarta_Porte))
        End If

        Using cnn As New SqlConnection(StringCnn)
            cnn.Open()

            ' dalMoradas.Gravar and the stored procedure share this transaction, so the address
            ' and the document are committed together. If anything throws before Commit, disposing
            ' the uncommitted SqlTransaction rolls both back.
            Using trans As SqlTransaction = cnn.BeginTransaction

                ' These two values are copied from Servico_Ficha before Calcular_Precos runs. Any
                ' use of them there, and the @Relacao and @Taxa_Combustivel parameters later,
                ' therefore see the service's current values and not those the object was loaded
                ' with.
                umaCarta_Porte.Relacao = umaCarta_Porte.Servico_Ficha.Conversao
                umaCarta_Porte.Taxa_Combustivel = umaCarta_Porte.Servico_Ficha.Taxa_Combustivel

                ' Calcular_Precos must run after the assignments above and before any parameter is
                ' built. The price fields sent below, such as @Total, are read from the object
                ' only after it returns.
                Calcular_Precos(umaCarta_Porte)

                ' The stored count always comes from the list, so a count set by the caller is
                ' replaced. An empty list stores 0.
                umaCarta_Porte.Total_Pacotes = umaCarta_Porte.Pacotes.Count

                ' The access point address is saved only when an AccessPointID is present.
                ' Otherwise no address write happens and @AccessPointID is still sent through
                ' NullValueDB.
                If Not String.IsNullOrEmpty(umaCarta_Porte.AccessPointID) Then
                    dalMoradas.GetInstance.Gravar(umaCarta_Porte.AccessPointMorada, cnn, trans)
                End If

                Using cmd As New SqlCommand("Alterar_Carta_Porte", cnn, trans)

                    cmd.CommandType = CommandType.StoredProcedure

                    cmd.Parameters.AddWithValue("@Carta_Porte", umaCarta_Porte.Carta_Porte)
                    ' An empty or Nothing string is sent as DBNull, so the column gets NULL rather
                    ' than "". The CType to Object gives both branches of If a common type;
                    ' without it, DBNull and String would not combine.
                    cmd.Parameters.AddWithValue("@Serie", If(String.IsNullOrEmpty(umaCarta_Porte.Serie), DBNull.Value, CType(umaCarta_Porte.Serie, Object)))
                    cmd.Parameters.AddWithValue("@Utilizador", If(String.IsNullOrEmpty(umaCarta_Porte.Utilizador), DBNull.Value, CType(umaCarta_Porte.Utilizador, Object)))
                    cmd.Parameters.AddWithValue("@Cliente", If(String.IsNullOrEmpty(umaCarta_Porte.Cliente), DBNull.Value, CType(umaCarta_Porte.Cliente, Object)))
                    cmd.Parameters.AddWithValue("@Servico", If(String.IsNullOrEmpty(umaCarta_Porte.Servico), DBNull.Value, CType(umaCarta_Porte.Servico, Object)))
                    ' Unlike the fields around it, @De falls back to an empty string instead of
                    ' DBNull. An unset origin is therefore stored as "" and not NULL, and @Para
                    ' below does the same.
                    cmd.Parameters.AddWithValue("@De", If(String.IsNullOrEmpty(umaCarta_Porte.De), "", umaCarta_Porte.De))
                    cmd.Parameters.AddWithValue("@NomeRemetente", If(String.IsNullOrEmpty(umaCarta_Porte.NomeRemetente), DBNull.Value, CType(umaCarta_Porte.NomeRemetente, Object)))
                    cmd.Parameters.AddWithValue("@TelefoneRemetente", If(String.IsNullOrEmpty(umaCarta_Porte.TelefoneRemetente), DBNull.Value, CType(umaCarta_Porte.TelefoneRemetente, Object)))
                    cmd.Parameters.AddWithValue("@Morada1Remetente", If(String.IsNullOrEmpty(umaCarta_Porte.Morada1Remetente), DBNull.Value, CType(umaCarta_Porte.Morada1Remetente, Object)))
                    cmd.Parameters.AddWithValue("@Morada2Remetente", If(String.IsNullOrEmpty(umaCarta_Porte.Morada2Remetente), DBNull.Value, CType(umaCarta_Porte.Morada2Remetente, Object)))
                    cmd.Parameters.AddWithValue("@CodigoPostalRemetente", If(String.IsNullOrEmpty(umaCarta_Porte.CodigoPostalRemetente), DBNull.Value, CType(umaCarta_Porte.CodigoPostalRemetente, Object)))
                    cmd.Parameters.AddWithValue("@CidadeRemetente", If(String.IsNullOrEmpty(umaCarta_Porte.CidadeRemetente), DBNull.Value, CType(umaCarta_Porte.CidadeRemetente, Object)))
                    cmd.Parameters.AddWithValue("@PaisRemetente", If(String.IsNullOrEmpty(umaCarta_Porte.PaisRemetente), DBNull.Value, CType(umaCarta_Porte.PaisRemetente, Object)))
                    cmd.Parameters.AddWithValue("@USA_EstadoRemetente", If(String.IsNullOrEmpty(umaCarta_Porte.USA_EstadoRemetente), DBNull.Value, CType(umaCarta_Porte.USA_EstadoRemetente, Object)))

                    cmd.Parameters.AddWithValue("@Para", If(String.IsNullOrEmpty(umaCarta_Porte.Para), "", umaCarta_Porte.Para))
                    cmd.Parameters.AddWithValue("@NomeDestinatario", If(String.IsNullOrEmpty(umaCarta_Porte.NomeDestinatario), DBNull.Value, CType(umaCarta_Porte.NomeDestinatario, Object)))
                    cmd.Parameters.AddWithValue("@TelefoneDestinatario", If(String.IsNullOrEmpty(umaCarta_Porte.TelefoneDestinatario), DBNull.Value, CType(umaCarta_Porte.TelefoneDestinatario, Object)))
                    cmd.Parameters.AddWithValue("@Morada1Destinatario", If(String.IsNullOrEmpty(umaCarta_Porte.Morada1Destinatario), DBNull.Value, CType(umaCarta_Porte.Morada1Destinatario, Object)))
                    cmd.Parameters.AddWithValue("@Morada2Destinatario", If(String.IsNullOrEmpty(umaCarta_Porte.Morada2Destinatario), DBNull.Value, CType(umaCarta_Porte.Morada2Destinatario, Object)))
                    cmd.Parameters.AddWithValue("@CodigoPostalDestinatario", If(String.IsNullOrEmpty(umaCarta_Porte.CodigoPostalDestinatario), DBNull.Value, CType(umaCarta_Porte.CodigoPostalDestinatario, Object)))
                    cmd.Parameters.AddWithValue("@CidadeDestinatario", If(String.IsNullOrEmpty(umaCarta_Porte.CidadeDestinatario), DBNull.Value, CType(umaCarta_Porte.CidadeDestinatario, Object)))
                    cmd.Parameters.AddWithValue("@PaisDestinatario", If(String.IsNullOrEmpty(umaCarta_Porte.PaisDestinatario), DBNull.Value, CType(umaCarta_Porte.PaisDestinatario, Object)))
                    cmd.Parameters.AddWithValue("@USA_EstadoDestinatario", If(String.IsNullOrEmpty(umaCarta_Porte.USA_EstadoDestinatario), DBNull.Value, CType(umaCarta_Porte.USA_EstadoDestinatario, Object)))

                    ' Non-string fields are passed as they are. AddWithValue infers each SQL type
                    ' from the .NET type of the value, so changing a property's type on
                    ' clsCartas_Porte changes the parameter type sent.
                    cmd.Parameters.AddWithValue("@Tipo_Destinatario", umaCarta_Porte.Tipo_Destinatario)
                    cmd.Parameters.AddWithValue("@Contra_Reembolso", umaCarta_Porte.Contra_Reembolso)
                    cmd.Parameters.AddWithValue("@Valor", umaCarta_Porte.Valor)
                    cmd.Parameters.AddWithValue("@Contra_Reembolso_Valor", umaCarta_Porte.Contra_Reembolso_Valor)
                    cmd.Parameters.AddWithValue("@Contra_Reembolso_Percentagem", umaCarta_Porte.Contra_Reembolso_Percentagem)
                    cmd.Parameters.AddWithValue("@paga_observacoes", If(String.IsNullOrEmpty(umaCarta_Porte.paga_observacoes), DBNull.Value, CType(umaCarta_Porte.paga_observacoes, Object)))
                    cmd.Parameters.AddWithValue("@Empresa_Externa", If(String.IsNullOrEmpty(umaCarta_Porte.Empresa_Externa), DBNull.Value, CType(umaCarta_Porte.Empresa_Externa, Object)))
                    cmd.Parameters.AddWithValue("@Num_Carta_Porte_Ext", If(String.IsNullOrEmpty(umaCarta_Porte.Num_Carta_Porte_Ext), DBNull.Value, CType(umaCarta_Porte.Num_Carta_Porte_Ext, Object)))
                    cmd.Parameters.AddWithValue("@Servico_Ext", If(String.IsNullOrEmpty(umaCarta_Porte.Servico_Ext), DBNull.Value, CType(umaCarta_Porte.Servico_Ext, Object)))
                    cmd.Parameters.AddWithValue("@Total_Pacotes", umaCarta_Porte.Total_Pacotes)
                    cmd.Parameters.AddWithValue("@Total_Kgs", umaCarta_Porte.Total_Kgs)
                    cmd.Parameters.AddWithValue("@Relacao", umaCarta_Porte.Relacao)
                    cmd.Parameters.AddWithValue("@Taxa_Combustivel", umaCarta_Porte.Taxa_Combustivel)
                    cmd.Parameters.AddWithValue("@Taxa_Combustivel_Desconto", umaCarta_Porte.Taxa_Combustivel_Desconto)
                    cmd.Parameters.AddWithValue("@Total", umaCarta_Porte.Total)
                    cmd.Parameters.AddWithValue("@Data", umaCarta_Porte.Data)
                    cmd.Parameters.AddWithValue("@Tipo", umaCarta_Porte.Tipo)
                    cmd.Parameters.AddWithValue("@Tipo_Pacote", If(String.IsNullOrEmpty(umaCarta_Porte.Tipo_Pacote), DBNull.Value, CType(umaCarta_Porte.Tipo_Pacote, Object)))
                    cmd.Parameters.AddWithValue("@Pedido_Documento", umaCarta_Porte.Pedido_Documento)
                    cmd.Parameters.AddWithValue("@Pedido_Documento_Observacoes", If(String.IsNullOrEmpty(umaCarta_Porte.Pedido_Documento_Observacoes), DBNull.Value, CType(umaCarta_Porte.Pedido_Documento_Observacoes, Object)))
                    cmd.Parameters.AddWithValue("@Forma_Irregular", umaCarta_Porte.Forma_Irregular)
                    cmd.Parameters.AddWithValue("@Valor_Forma_Irregular", umaCarta_Porte.Valor_Forma_Irregular)
                    cmd.Parameters.AddWithValue("@Seguro", umaCarta_Porte.Seguro)
                    cmd.Parameters.AddWithValue("@Valor_Mercadoria", umaCarta_Porte.Valor_Mercadoria)
                    cmd.Parameters.AddWithValue("@Seguro_Valor", umaCarta_Porte.Seguro_Valor)
                    cmd.Parameters.AddWithValue("@Seguro_Desconto", umaCarta_Porte.Seguro_Desconto)

                    cmd.Parameters.AddWithValue("@Recolha_Entrega", umaCarta_Porte.Recolha_Entrega)
                    cmd.Parameters.AddWithValue("@Recolha_Pacotes", umaCarta_Porte.Recolha_Pacotes)

                    ' From here on, the optional values go through NullValueDB instead of the
                    ' inline If pattern used above.
                    cmd.Parameters.AddWithValue("@EmailRemetente", NullValueDB(umaCarta_Porte.EmailRemetente))
                    cmd.Parameters.AddWithValue("@EmailDestinatario", NullValueDB(umaCarta_Porte.EmailDestinatario))
                    cmd.Parameters.AddWithValue("@ReferenciaCliente", NullValueDB(umaCarta_Porte.ReferenciaCliente))

                    cmd.Parameters.AddWithValue("@PagamentoPortes", NullValueDB(umaCarta_Porte.PagamentoPortes))
                    cmd.Parameters.AddWithValue("@ContaTerceiros", NullValueDB(umaCarta_Porte.ContaTerceiros))
                    cmd.Parameters.AddWithValue("@EntregaSabado", NullValueDB(umaCarta_Porte.EntregaSabado))
                    cmd.Parameters.AddWithValue("@AgenciaEnvialia", NullValueDB(umaCarta_Porte.AgenciaEnvialia))
                    cmd.Parameters.AddWithValue("@AgenciaTipsa", NullValueDB(umaCarta_Porte.AgenciaTipsa))
                    cmd.Parameters.AddWithValue("@AgenciaSV", NullValueDB(umaCarta_Porte.AgenciaSV))
                    cmd.Parameters.AddWithValue("@ContaTerceirosCodigoPostal", NullValueDB(umaCarta_Porte.ContaTerceirosCodigoPostal))
                    cmd.Parameters.AddWithValue("@ContaTerceirosPais", NullValueDB(umaCarta_Porte.ContaTerceirosPais))

                    cmd.Parameters.AddWithValue("@PagamentoDespesasAlfandegarias", NullValueDB(umaCarta_Porte.PagamentoDespesasAlfandegarias))
                    cmd.Parameters.AddWithValue("@PagamentoDespesasAlfandegariasConta", NullValueDB(umaCarta_Porte.PagamentoDespesasAlfandegariasConta))
                    cmd.Parameters.AddWithValue("@PagamentoDespesasAlfandegariasCodigoPostal", NullValueDB(umaCarta_Porte.PagamentoDespesasAlfandegariasCodigoPostal))
                    cmd.Parameters.AddWithValue("@PagamentoDespesasAlfandegariasPais", NullValueDB(umaCarta_Porte.PagamentoDespesasAlfandegariasPais))

                    cmd.Parameters.AddWithValue("@CobrancaDinheiro", NullValueDB(umaCarta_Porte.CobrancaDinheiro))
                    cmd.Parameters.AddWithValue("@ServicoFaturacao", NullValueDB(umaCarta_Porte.ServicoFaturacao))


                    ' The operator is stored with the change through the same helper as the other
                    ' optional values, besides appearing in the snapshot file name.
                    cmd.Parameters.AddWithValue("@Operador", NullValueDB(Operador))

                    cmd.Parameters.AddWithValue("@CodigoClienteEnvialia", NullValueDB(umaCarta_Porte.CodigoClienteEnvialia))
                    cmd.Parameters.AddWithValue("@CodigoClienteTipsa", NullValueDB(umaCarta_Porte.CodigoClienteTipsa))

                    cmd.Parameters.AddWithValue("@DataEntregaInicial", NullValueDB(umaCarta_Porte.DataEntregaInicial))
                    cmd.Parameters.AddWithValue("@DataEntregaFinal", NullValueDB(umaCarta_Porte.DataEntregaFinal))

                    cmd.Parameters.AddWithValue("@GoExpressAccountCode", NullValueDB(umaCarta_Porte.GoExpressAccountCode))

                    cmd.Parameters.AddWithValue("@CTTExpressoAuthenticationID", NullValueDB(umaCarta_Porte.CTTExpressoAuthenticationID))
                    cmd.Parameters.AddWithValue("@CTTExpressoClientId", NullValueDB(umaCarta_Porte.CTTExpressoClientId))
                    cmd.Parameters.AddWithValue("@CTTExpressoContractId", NullValueDB(umaCarta_Porte.CTTExpressoContractId))
                    cmd.Parameters.AddWithValue("@CTTExpressoUserId", NullValueDB(umaCarta_Porte.CTTExpressoUserId))

                    cmd.Parameters.AddWithValue("@FilialDestino", NullValueDB(umaCarta_Porte.FilialDestino))
                    cmd.Parameters.AddWithValue("@Filial", NullValueDB(umaCarta_Porte.Filial))

                    cmd.Parameters.AddWithValue("@CartaPorteRecolha", NullValueDB(umaCarta_Porte.CartaPorteRecolha))
                    cmd.Parameters.AddWithValue("@N_Recolha", NullValueDB(umaCarta_Porte.N_Recolha))
                    cmd.Parameters.AddWithValue("@Data_Recolha", NullValueDB(umaCarta_Porte.Data_Recolha))
                    cmd.Parameters.AddWithValue("@DataRecolhaFinal", NullValueDB(umaCarta_Porte.DataRecolhaFinal))
                    cmd.Parameters.AddWithValue("@DataRecolhaInicial2", NullValueDB(umaCarta_Porte.DataRecolhaInicial2))
                    cmd.Parameters.AddWithValue("@DataRecolhaFinal2", NullValueDB(umaCarta_Porte.DataRecolhaFinal2))
                    cmd.Parameters.AddWithValue("@UPSCustosExpedicao", NullValueDB(umaCarta_Porte.UPSCustosExpedicao))

                    cmd.Parameters.AddWithValue("@CodigoAT", NullValueDB(umaCarta_Porte.CodigoAT))
                    cmd.Parameters.AddWithValue("@CentroCustos", NullValueDB(umaCarta_Porte.CentroCustos))

                    ' AccessPointMoradaID is read after dalMoradas.Gravar has run on
                    ' AccessPointMorada, on the same transaction.
                    cmd.Parameters.AddWithValue("@AccessPointID", NullValueDB(umaCarta_Porte.AccessPointID))
                    cmd.Parameters.AddWithValue("@AccessPointMoradaID", NullValueDB(umaCarta_Porte.AccessPointMoradaID))

                    ' Packages travel as one XML string that the procedure receives in @Pacotes.
                    ' Each package's elements are joined with "</Pacote><Pacote>" and the result
                    ' is wrapped, so two packages give
                    ' <Pacotes><Pacote>…first…</Pacote><Pacote>…second…</Pacote></Pacotes>. An
                    ' empty list still produces one empty <Pacote></Pacote>. Only Descricao is
                    ' passed through SecurityElement.Escape, which replaces <, >, &, " and '. The
                    ' other values are inserted with String.Format, so numbers such as Peso follow
                    ' the current culture's format.
                    cmd.Parameters.AddWithValue("@Pacotes", String.Format("<Pacotes><Pacote>{0}</Pacote></Pacotes>",
                      String.Join("</Pacote><Pacote>", umaCarta_Porte.Pacotes.Select(Function(x) String.Format("<Id_Pacote>{0}</Id_Pacote><Tipo_Pacote>{1}</Tipo_Pacote><Descricao>{2}</Descricao><Peso>{3}</Peso><Comprimento>{4}</Comprimento><Largura>{5}</Largura><Altura>{6}</Altura>", x.Id_Pacote, x.Tipo_Pacote, Security.SecurityElement.Escape(x.Descricao), x.Peso, x.Comprimento, x.Largura, x.Altura)).ToArray)))

                    ' The affected-row count is not checked, so an update that matches no row does
                    ' not raise an error here.
                    cmd.ExecuteNonQuery()

                End Using

                ' Commit is reached only when the address save and the procedure call both
                ' finished without throwing.
                trans.Commit()

            End Using

        End Using

    End Sub
#End Region

End Class
