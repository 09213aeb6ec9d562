''' <summary>
''' Shared table shapes for the waybill tests: the loaders read many columns by name, so their answers carry all of them.
''' </summary>
Public MustInherit Class CartasPorteBase
    Inherits TesteServidor

    ' Every column the waybill loaders read by name (String and NULL unless a row gives a value of another type).
    Private Const Colunas As String = "ID CartaPorte Carta_Porte Serie Utilizador Cliente Servico De NomeRemetente TelefoneRemetente " &
        "Morada1Remetente Morada2Remetente CodigoPostalRemetente CidadeRemetente PaisRemetente USA_EstadoRemetente Para NomeDestinatario " &
        "TelefoneDestinatario Morada1Destinatario Morada2Destinatario CodigoPostalDestinatario CidadeDestinatario PaisDestinatario " &
        "USA_EstadoDestinatario Tipo_Destinatario Contra_Reembolso Valor Contra_Reembolso_Valor Contra_Reembolso_Percentagem paga_observacoes " &
        "Empresa_Externa Num_Carta_Porte_Ext Servico_Ext Total_Pacotes Total_Kgs Relacao Taxa_Combustivel Taxa_Combustivel_Desconto Total Data " &
        "Estado Hora_Fecho validacao Tipo Pri_NumDoc Pri_TipoDoc Pri_Serie Pri_Filial Filial Tipo_Pacote Pedido_Documento " &
        "Pedido_Documento_Observacoes Forma_Irregular Valor_Forma_Irregular Seguro Valor_Mercadoria Seguro_Valor Seguro_Desconto Recolha_Entrega " &
        "Recolha_Pacotes Empresa_Servico PrecoManual ReferenciaCliente CodigoAT CentroCustos PrecoManualFornecedor PrecoManualTaxaCombustivel " &
        "CobrancaDinheiro Validacao_Seguro_Operador Estado_Seguro Data_Validacao_Seguro Tipo_Mercadoria_Seguro Descricao_Mercadoria_Seguro " &
        "Recolha_Exportada Seguimento_Observacoes Erro_Faturacao Recolha_Efetuada CartaPorteRecolha N_Recolha Data_Recolha DataRecolhaFinal " &
        "DataRecolhaInicial2 DataRecolhaFinal2 N_Carta_Porte_Recolha Data_Chegada_Recolha Prova_Entrega EmailRemetente EmailDestinatario " &
        "PagamentoPortes ContaTerceiros EntregaSabado AgenciaEnvialia AgenciaTipsa AgenciaSV ContaTerceirosCodigoPostal ContaTerceirosPais DAC " &
        "PagamentoDespesasAlfandegarias PagamentoDespesasAlfandegariasConta PagamentoDespesasAlfandegariasCodigoPostal " &
        "PagamentoDespesasAlfandegariasPais AcompanhamentoManual ServicoFaturacao CodigoClienteEnvialia CodigoClienteTipsa DataEntregaInicial " &
        "DataEntregaFinal GoExpressAccountCode CTTExpressoAuthenticationID CTTExpressoClientId CTTExpressoContractId CTTExpressoUserId " &
        "FilialDestino UPSCustosExpedicao PesoAuditado TrackingURL NomeCliente NomeServico FemaPro NomeServicoFaturacao AccessPointID " &
        "AccessPointMoradaID EnvioUrgente Username Nome Morada Codigo_Postal Localidade Pais Telefone Email Contacto Incidencia DataRecolha " &
        "Recolhida Zona ServicoNome TotalItems PageNumber"

    ''' <summary>A waybill-shaped table, one row per array of name/value pairs (UPSCustosExpedicao is 0 unless given).</summary>
    Protected Shared Function Cartas(ParamArray linhas()() As Object) As DataTable
        ' Columns come first, and each is typed by scanning every row. A column starts as String
        ' (Decimal for UPSCustosExpedicao), and any non-Nothing value given under its name
        ' replaces that type, so the last such value over all rows wins. For example,
        ' {"Carta_Porte", 7} makes Carta_Porte an Int32 column, and {"Total", 12.5D} makes Total a
        ' Decimal column.
        Dim t As New DataTable()
        For Each n In Colunas.Split(" "c)
            Dim tipo As Type = If(n = "UPSCustosExpedicao", GetType(Decimal), GetType(String))
            For Each l In linhas
                For i = 0 To l.Length - 1 Step 2
                    ' Each row array alternates a name with its value, so l(i + 1) is the value
                    ' for l(i). An array of odd length makes this index run past its end.
                    If CStr(l(i)) = n AndAlso l(i + 1) IsNot Nothing Then tipo = l(i + 1).GetType()
                Next
            Next
            ' Only names in Colunas become columns. When a row fills its cells, a name that is not
            ' in the list has no column and the DataRow indexer throws.
            t.Columns.Add(n, tipo)
        Next
        For Each l In linhas
            Dim r = t.NewRow()
            ' This is set before the row's own pairs, so a row that gives UPSCustosExpedicao
            ' overrides the 0. Every column the row does not name stays DBNull.
            r("UPSCustosExpedicao") = 0D
            For i = 0 To l.Length - 1 Step 2
                ' Nothing is stored as DBNull.Value, so the loaders see a NULL column, as they
                ' would from the server.
                r(CStr(l(i))) = If(l(i + 1), DBNull.Value)
            Next
            t.Rows.Add(r)
        Next
        Return t
    End Function

    ''' <summary>An empty result set.</summary>
    Protected Shared Function Vazia() As DataTable
        ' A single Int32 column with no rows: a result set whose shape is valid but which holds
        ' nothing to read.
        Return Tabela("Nada:Int32")
    End Function

    ''' <summary>The answer of a procedure that loads one waybill: the waybill, then ten empty result sets.</summary>
    Protected Sub ResponderFicha(procedimento As String, carta As DataTable, ParamArray seguintes() As DataTable)
        ' The waybill table always comes first, followed by the caller's extra result sets in the
        ' order given.
        Dim tabelas As New List(Of DataTable) From {carta}
        tabelas.AddRange(seguintes)
        ' Empty result sets pad the answer to eleven tables. With the waybill and two extras,
        ' eight empties are added; with eleven or more tables, nothing is added and all are
        ' answered.
        While tabelas.Count < 11 : tabelas.Add(Vazia()) : End While
        Responder(procedimento, tabelas.ToArray())
    End Sub

    ''' <summary>Package rows: Carta_Porte, Serie, Id_Pacote, Peso.</summary>
    Protected Shared Function Pacotes(ParamArray linhas()() As Object) As DataTable
        ' Rows give values positionally in this column order. Id_Pacote is Int16, so rows must
        ' pass a Short, such as 1S.
        Return Tabela("Carta_Porte:Int32,Serie:String,Id_Pacote:Int16,Peso:Decimal", linhas)
    End Function
End Class
