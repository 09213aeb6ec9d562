' Builds one transport-document object (clsCartas_Porte) from a DataSet whose eleven result sets
' are read by position. Table 0 supplies the header row. Tables 1 to 10 supply the child
' collections and sub-objects, loaded through the DALConn getLista and getFicha helpers. Scalar
' fields are copied column by column from the first row of table 0. Each column is checked for
' DBNull or passed through a DALConn helper. When the DataSet is missing, has too few tables or
' has no header row, no object is built and Nothing is returned.
Imports System.Data.SqlClient

Partial Public Class dalCartas_Porte
    Inherits dalBase

    ''' <summary>
    ''' The tables are read by index, not by name, so whatever fills Dados must return its result
    ''' sets in exactly this order: header, packages, extras, CODs, DACs, states, billing alerts,
    ''' volume audits, complaint, complaint attachments and access-point address. Inserting or
    ''' reordering a result set upstream silently shifts every child property.
    ''' </summary>
    Private Function CarregarFicha(ByVal Dados As DataSet) As Classes.clsCartas_Porte
        Dim Ficha As Classes.clsCartas_Porte = Nothing
        Dim row As DataRow

        ' Count > 10 requires at least 11 tables, because indexes 0 through 10 are all read below.
        ' For example, a DataSet with 10 tables returns Nothing even when table 0 has rows. Only
        ' Rows(0) of the header table is read, and any further rows are ignored.
        If Not Dados Is Nothing AndAlso Dados.Tables.Count > 10 AndAlso Dados.Tables(0).Rows.Count > 0 Then
            Ficha = New Classes.clsCartas_Porte()

            ''************Bloco de Carregamento de Lista
            Ficha.Pacotes = DALConn.getLista(Of Classes.clsCP_Pacotes)(Dados.Tables(1), "")
            ' Every list loader here passes an empty string as the second argument. Only the
            ' complaint's sub-objects below pass a non-empty one.
            Ficha.Extras = DALConn.getLista(Of Classes.CartaPorteExtra)(Dados.Tables(2), "")
            ' Tables 3 and 4 use getFicha rather than getLista. This is the same call used for the
            ' single Reclamacao and AccessPointMorada, not the list-building one.
            Ficha.Cods = DALConn.getFicha(Of Classes.clsCarta_Porte_CODs)(Dados.Tables(3), "")
            Ficha.Dacs = DALConn.getFicha(Of Classes.clsCarta_Porte_DACs)(Dados.Tables(4), "")
            Ficha.Estados = DALConn.getLista(Of Classes.clsCP_Estados)(Dados.Tables(5), "")
            Ficha.Alertas = DALConn.getLista(Of Classes.CartaPorteAlertaFaturacao)(Dados.Tables(6), "")
            Ficha.Auditorias = DALConn.getLista(Of Classes.AuditoriaVolume)(Dados.Tables(7), "")

            ' The IsNot Nothing checks that follow exist for the case where getFicha returns
            ' Nothing for table 8. Without them, setting Tipo, TipoEmbalagem or Anexos would throw
            ' a NullReferenceException.
            Ficha.Reclamacao = DALConn.getFicha(Of Classes.Reclamacao)(Dados.Tables(8), "")
            If Ficha.Reclamacao IsNot Nothing Then
                ' Table 8 is read again with a non-empty second argument, so the complaint type
                ' and packaging type are built from that same result set rather than from separate
                ' tables.
                Ficha.Reclamacao.Tipo = DALConn.getFicha(Of Classes.TipoReclamacao)(Dados.Tables(8), "TiposReclamacao")
                Ficha.Reclamacao.TipoEmbalagem = DALConn.getFicha(Of Classes.clsTipos_Pacote)(Dados.Tables(8), "Tipos_Pacote")
            End If

            ' Attachments in table 9 are only loaded when a complaint exists. Table 9 must still
            ' be present for the count check to pass, but it is otherwise ignored.
            If Ficha.Reclamacao IsNot Nothing Then Ficha.Reclamacao.Anexos = DALConn.getLista(Of Classes.ReclamacaoAnexo)(Dados.Tables(9), "")

            ''****************************************************************

            Ficha.AccessPointMorada = DALConn.getFicha(Of Classes.clsMorada)(Dados.Tables(10), "")

            ''*******************************************************************
            row = Dados.Tables(0).Rows(0)

            ' ID goes through ToString instead of CStr, so a numeric or GUID column arrives as its
            ' string form rather than failing conversion.
            Ficha.ID = If(row("ID") Is DBNull.Value, Nothing, row("ID").ToString())
            Ficha.CartaPorte = If(row("CartaPorte") Is DBNull.Value, Nothing, CStr(row("CartaPorte")))
            ' When the other branch is a value-type conversion (CInt, CDec, CBool, CDate, CShort,
            ' CChar), VB gives the If expression that type. Nothing therefore becomes the type's
            ' default, even for a nullable property. A DBNull Carta_Porte arrives as 0, a DBNull
            ' Valor as 0D and a DBNull flag as False.
            Ficha.Carta_Porte = If(row("Carta_Porte") Is DBNull.Value, Nothing, CInt(row("Carta_Porte")))
            Ficha.Serie = If(row("Serie") Is DBNull.Value, Nothing, CStr(row("Serie")))
            Ficha.Utilizador = If(row("Utilizador") Is DBNull.Value, Nothing, CStr(row("Utilizador")))
            Ficha.Cliente = If(row("Cliente") Is DBNull.Value, Nothing, CStr(row("Cliente")))
            Ficha.Servico = If(row("Servico") Is DBNull.Value, Nothing, CStr(row("Servico")))
            Ficha.De = If(row("De") Is DBNull.Value, Nothing, CStr(row("De")))
            Ficha.NomeRemetente = If(row("NomeRemetente") Is DBNull.Value, Nothing, CStr(row("NomeRemetente")))
            Ficha.TelefoneRemetente = If(row("TelefoneRemetente") Is DBNull.Value, Nothing, CStr(row("TelefoneRemetente")))
            Ficha.Morada1Remetente = If(row("Morada1Remetente") Is DBNull.Value, Nothing, CStr(row("Morada1Remetente")))
            Ficha.Morada2Remetente = If(row("Morada2Remetente") Is DBNull.Value, Nothing, CStr(row("Morada2Remetente")))
            Ficha.CodigoPostalRemetente = If(row("CodigoPostalRemetente") Is DBNull.Value, Nothing, CStr(row("CodigoPostalRemetente")))
            Ficha.CidadeRemetente = If(row("CidadeRemetente") Is DBNull.Value, Nothing, CStr(row("CidadeRemetente")))
            Ficha.PaisRemetente = If(row("PaisRemetente") Is DBNull.Value, Nothing, CStr(row("PaisRemetente")))
            Ficha.USA_EstadoRemetente = If(row("USA_EstadoRemetente") Is DBNull.Value, Nothing, CStr(row("USA_EstadoRemetente")))
            Ficha.Para = If(row("Para") Is DBNull.Value, Nothing, CStr(row("Para")))
            Ficha.NomeDestinatario = If(row("NomeDestinatario") Is DBNull.Value, Nothing, CStr(row("NomeDestinatario")))
            Ficha.TelefoneDestinatario = If(row("TelefoneDestinatario") Is DBNull.Value, Nothing, CStr(row("TelefoneDestinatario")))
            Ficha.Morada1Destinatario = If(row("Morada1Destinatario") Is DBNull.Value, Nothing, CStr(row("Morada1Destinatario")))
            Ficha.Morada2Destinatario = If(row("Morada2Destinatario") Is DBNull.Value, Nothing, CStr(row("Morada2Destinatario")))
            Ficha.CodigoPostalDestinatario = If(row("CodigoPostalDestinatario") Is DBNull.Value, Nothing, CStr(row("CodigoPostalDestinatario")))
            Ficha.CidadeDestinatario = If(row("CidadeDestinatario") Is DBNull.Value, Nothing, CStr(row("CidadeDestinatario")))
            Ficha.PaisDestinatario = If(row("PaisDestinatario") Is DBNull.Value, Nothing, CStr(row("PaisDestinatario")))
            Ficha.USA_EstadoDestinatario = If(row("USA_EstadoDestinatario") Is DBNull.Value, Nothing, CStr(row("USA_EstadoDestinatario")))
            ' CChar keeps only the first character of a string, so a stored "AB" becomes "A"c. The
            ' same holds for Tipo further down.
            Ficha.Tipo_Destinatario = If(row("Tipo_Destinatario") Is DBNull.Value, Nothing, CChar(row("Tipo_Destinatario")))
            Ficha.Contra_Reembolso = If(row("Contra_Reembolso") Is DBNull.Value, Nothing, CBool(row("Contra_Reembolso")))
            Ficha.Valor = If(row("Valor") Is DBNull.Value, Nothing, CDec(row("Valor")))
            Ficha.Contra_Reembolso_Valor = If(row("Contra_Reembolso_Valor") Is DBNull.Value, Nothing, CDec(row("Contra_Reembolso_Valor")))
            Ficha.Contra_Reembolso_Percentagem = If(row("Contra_Reembolso_Percentagem") Is DBNull.Value, Nothing, CDec(row("Contra_Reembolso_Percentagem")))
            Ficha.CobrancaDinheiro = If(row("CobrancaDinheiro") Is DBNull.Value, Nothing, CBool(row("CobrancaDinheiro")))

            Ficha.paga_observacoes = If(row("paga_observacoes") Is DBNull.Value, Nothing, CStr(row("paga_observacoes")))
            Ficha.Empresa_Externa = If(row("Empresa_Externa") Is DBNull.Value, Nothing, CStr(row("Empresa_Externa")))
            Ficha.Num_Carta_Porte_Ext = If(row("Num_Carta_Porte_Ext") Is DBNull.Value, Nothing, CStr(row("Num_Carta_Porte_Ext")))
            Ficha.Servico_Ext = If(row("Servico_Ext") Is DBNull.Value, Nothing, CStr(row("Servico_Ext")))

            ' CShort throws an OverflowException if the stored count falls outside -32768 to
            ' 32767. CShort also rounds fractional values, so 2.5 becomes 2 under banker's
            ' rounding.
            Ficha.Total_Pacotes = If(row("Total_Pacotes") Is DBNull.Value, Nothing, CShort(row("Total_Pacotes")))
            Ficha.Total_Kgs = If(row("Total_Kgs") Is DBNull.Value, Nothing, CDec(row("Total_Kgs")))
            Ficha.Relacao = If(row("Relacao") Is DBNull.Value, Nothing, CDec(row("Relacao")))
            Ficha.Taxa_Combustivel = If(row("Taxa_Combustivel") Is DBNull.Value, Nothing, CDec(row("Taxa_Combustivel")))
            Ficha.Taxa_Combustivel_Desconto = If(row("Taxa_Combustivel_Desconto") Is DBNull.Value, Nothing, CDec(row("Taxa_Combustivel_Desconto")))
            Ficha.Total = If(row("Total") Is DBNull.Value, Nothing, CDec(row("Total")))
            ' Because of the CDate branch, a DBNull Data yields Date.MinValue (1/1/0001 00:00),
            ' not an empty date. Code that tests for "no date" must check for that value.
            ' Hora_Fecho below behaves the same way.
            Ficha.Data = If(row("Data") Is DBNull.Value, Nothing, CDate(row("Data")))
            Ficha.Estado = If(row("Estado") Is DBNull.Value, Nothing, CStr(row("Estado")))

            Ficha.Hora_Fecho = If(row("Hora_Fecho") Is DBNull.Value, Nothing, CDate(row("Hora_Fecho")))

            Ficha.validacao = If(row("validacao") Is DBNull.Value, Nothing, CStr(row("validacao")))

            Ficha.Tipo = If(row("Tipo") Is DBNull.Value, Nothing, CChar(row("Tipo")))
            Ficha.Pri_NumDoc = If(row("Pri_NumDoc") Is DBNull.Value, Nothing, CInt(row("Pri_NumDoc")))
            Ficha.Pri_TipoDoc = If(row("Pri_TipoDoc") Is DBNull.Value, Nothing, CStr(row("Pri_TipoDoc")))
            Ficha.Pri_Serie = If(row("Pri_Serie") Is DBNull.Value, Nothing, CStr(row("Pri_Serie")))
            Ficha.Pri_Filial = If(row("Pri_Filial") Is DBNull.Value, Nothing, CStr(row("Pri_Filial")))
            Ficha.Tipo_Pacote = If(row("Tipo_Pacote") Is DBNull.Value, Nothing, CStr(row("Tipo_Pacote")))
            Ficha.Pedido_Documento = If(row("Pedido_Documento") Is DBNull.Value, Nothing, CBool(row("Pedido_Documento")))
            Ficha.Pedido_Documento_Observacoes = If(row("Pedido_Documento_Observacoes") Is DBNull.Value, Nothing, CStr(row("Pedido_Documento_Observacoes")))

            Ficha.Forma_Irregular = If(row("Forma_Irregular") Is DBNull.Value, Nothing, CBool(row("Forma_Irregular")))
            Ficha.Valor_Forma_Irregular = If(row("Valor_Forma_Irregular") Is DBNull.Value, Nothing, CDec(row("Valor_Forma_Irregular")))

            Ficha.Seguro = If(row("Seguro") Is DBNull.Value, Nothing, CBool(row("Seguro")))
            Ficha.Valor_Mercadoria = If(row("Valor_Mercadoria") Is DBNull.Value, Nothing, CDec(row("Valor_Mercadoria")))
            Ficha.Seguro_Valor = If(row("Seguro_Valor") Is DBNull.Value, Nothing, CDec(row("Seguro_Valor")))
            ' This field is mapped through DALConn.NullValue instead of the inline DBNull test.
            ' Its null handling is whatever that helper returns, which may differ from the
            ' defaults produced by the inline If pattern.
            Ficha.Validacao_Seguro_Operador = DALConn.NullValue(row("Validacao_Seguro_Operador"))
            Ficha.Estado_Seguro = If(row("Estado_Seguro") Is DBNull.Value, Nothing, CStr(row("Estado_Seguro")))
            Ficha.Data_Validacao_Seguro = DALConn.NullValue(row("Data_Validacao_Seguro"))
            Ficha.Tipo_Mercadoria_Seguro = If(row("Tipo_Mercadoria_Seguro") Is DBNull.Value, Nothing, CStr(row("Tipo_Mercadoria_Seguro")))
            Ficha.Descricao_Mercadoria_Seguro = If(row("Descricao_Mercadoria_Seguro") Is DBNull.Value, Nothing, CStr(row("Descricao_Mercadoria_Seguro")))
            Ficha.Seguro_Desconto = If(row("Seguro_Desconto") Is DBNull.Value, Nothing, CDec(row("Seguro_Desconto")))

            Ficha.Recolha_Entrega = If(row("Recolha_Entrega") Is DBNull.Value, Nothing, CBool(row("Recolha_Entrega")))
            Ficha.Recolha_Pacotes = If(row("Recolha_Pacotes") Is DBNull.Value, Nothing, CShort(row("Recolha_Pacotes")))

            Ficha.Recolha_Exportada = If(row("Recolha_Exportada") Is DBNull.Value, Nothing, CBool(row("Recolha_Exportada")))

            ' No DBNull test is needed because DBNull.ToString returns String.Empty. This property
            ' therefore receives "" rather than Nothing when the column is null.
            Ficha.Seguimento_Observacoes = row("Seguimento_Observacoes").ToString()

            ' Here the null fallback is an explicit False rather than Nothing, though for a
            ' Boolean the result is the same.
            Ficha.Erro_Faturacao = If(row("Erro_Faturacao") Is DBNull.Value, False, CBool(row("Erro_Faturacao")))
            ' IIf is a function that returns Object and evaluates both branches. The column value
            ' is therefore assigned without an explicit C-conversion and relies on implicit
            ' conversion from Object at assignment. The If lines use a typed, short-circuiting
            ' expression instead. A stored value the property type cannot accept raises an
            ' InvalidCastException here.
            Ficha.Recolha_Efetuada = IIf(row("Recolha_Efetuada") Is DBNull.Value, False, row("Recolha_Efetuada"))
            Ficha.CartaPorteRecolha = IIf(row("CartaPorteRecolha") Is DBNull.Value, Nothing, row("CartaPorteRecolha"))
            Ficha.N_Recolha = IIf(row("N_Recolha") Is DBNull.Value, Nothing, row("N_Recolha"))
            Ficha.Data_Recolha = IIf(row("Data_Recolha") Is DBNull.Value, Nothing, row("Data_Recolha"))
            Ficha.DataRecolhaFinal = IIf(row("DataRecolhaFinal") Is DBNull.Value, Nothing, row("DataRecolhaFinal"))
            ' Since row(...) is Object, this If expression is typed Object as well. Nothing stays
            ' Nothing until the assignment converts it to the property's type.
            Ficha.DataRecolhaInicial2 = If(row("DataRecolhaInicial2") Is DBNull.Value, Nothing, row("DataRecolhaInicial2"))
            Ficha.DataRecolhaFinal2 = If(row("DataRecolhaFinal2") Is DBNull.Value, Nothing, row("DataRecolhaFinal2"))
            Ficha.N_Carta_Porte_Recolha = IIf(row("N_Carta_Porte_Recolha") Is DBNull.Value, Nothing, row("N_Carta_Porte_Recolha"))
            Ficha.Data_Chegada_Recolha = IIf(row("Data_Chegada_Recolha") Is DBNull.Value, Nothing, row("Data_Chegada_Recolha"))
            Ficha.Prova_Entrega = IIf(row("Prova_Entrega") Is DBNull.Value, Nothing, row("Prova_Entrega"))
            Ficha.EmailRemetente = IIf(row("EmailRemetente") Is DBNull.Value, Nothing, row("EmailRemetente"))
            Ficha.EmailDestinatario = IIf(row("EmailDestinatario") Is DBNull.Value, Nothing, row("EmailDestinatario"))
            Ficha.ReferenciaCliente = IIf(row("ReferenciaCliente") Is DBNull.Value, Nothing, row("ReferenciaCliente"))
            ' A null PagamentoPortes defaults to RemetentePaga rather than Nothing. A stored value
            ' is converted to the enum implicitly, so an integer with no matching member is still
            ' accepted as that number.
            Ficha.PagamentoPortes = IIf(row("PagamentoPortes") Is DBNull.Value, Classes.PagamentoPortesTipo.RemetentePaga, row("PagamentoPortes"))
            Ficha.ContaTerceiros = IIf(row("ContaTerceiros") Is DBNull.Value, Nothing, row("ContaTerceiros"))
            ' A null EntregaSabado defaults to False. AcompanhamentoManual and EnvioUrgente below
            ' follow the same rule.
            Ficha.EntregaSabado = IIf(row("EntregaSabado") Is DBNull.Value, False, row("EntregaSabado"))
            Ficha.AgenciaEnvialia = IIf(row("AgenciaEnvialia") Is DBNull.Value, Nothing, row("AgenciaEnvialia"))
            Ficha.AgenciaTipsa = IIf(row("AgenciaTipsa") Is DBNull.Value, Nothing, row("AgenciaTipsa"))
            Ficha.AgenciaSV = IIf(row("AgenciaSV") Is DBNull.Value, Nothing, row("AgenciaSV"))
            Ficha.ContaTerceirosCodigoPostal = IIf(row("ContaTerceirosCodigoPostal") Is DBNull.Value, Nothing, row("ContaTerceirosCodigoPostal"))
            Ficha.ContaTerceirosPais = IIf(row("ContaTerceirosPais") Is DBNull.Value, Nothing, row("ContaTerceirosPais"))
            ' DAC, the scalar column, is separate from the Dacs object loaded from table 4. Both
            ' are populated.
            Ficha.DAC = If(row("DAC") Is DBNull.Value, Nothing, CStr(row("DAC")))
            Ficha.PagamentoDespesasAlfandegarias = IIf(row("PagamentoDespesasAlfandegarias") Is DBNull.Value, Nothing, row("PagamentoDespesasAlfandegarias"))
            Ficha.PagamentoDespesasAlfandegariasConta = IIf(row("PagamentoDespesasAlfandegariasConta") Is DBNull.Value, Nothing, row("PagamentoDespesasAlfandegariasConta"))
            Ficha.PagamentoDespesasAlfandegariasCodigoPostal = IIf(row("PagamentoDespesasAlfandegariasCodigoPostal") Is DBNull.Value, Nothing, row("PagamentoDespesasAlfandegariasCodigoPostal"))
            Ficha.PagamentoDespesasAlfandegariasPais = IIf(row("PagamentoDespesasAlfandegariasPais") Is DBNull.Value, Nothing, row("PagamentoDespesasAlfandegariasPais"))
            Ficha.AcompanhamentoManual = IIf(row("AcompanhamentoManual") Is DBNull.Value, False, row("AcompanhamentoManual"))
            Ficha.ServicoFaturacao = If(row("ServicoFaturacao") Is DBNull.Value, Nothing, CStr(row("ServicoFaturacao")))
            ' Filial is assigned again further down through DALConn.NullValue. That later
            ' assignment is the value the returned object carries.
            Ficha.Filial = If(row("Filial") Is DBNull.Value, Nothing, CStr(row("Filial")))
            Ficha.PrecoManual = If(row("PrecoManual") Is DBNull.Value, Nothing, CDec(row("PrecoManual")))
            ' Both carrier client codes fall back to an empty string rather than Nothing. Callers
            ' can call string methods on them without a null check.
            Ficha.CodigoClienteEnvialia = If(row("CodigoClienteEnvialia") Is DBNull.Value, "", CStr(row("CodigoClienteEnvialia")))
            Ficha.CodigoClienteTipsa = If(row("CodigoClienteTipsa") Is DBNull.Value, "", CStr(row("CodigoClienteTipsa")))
            Ficha.DataEntregaInicial = If(row("DataEntregaInicial") Is DBNull.Value, Nothing, row("DataEntregaInicial"))
            Ficha.DataEntregaFinal = If(row("DataEntregaFinal") Is DBNull.Value, Nothing, row("DataEntregaFinal"))
            ' From here on most columns go through DALConn.NullValue, so their null result is
            ' defined by that helper rather than by the inline If and IIf patterns above.
            Ficha.GoExpressAccountCode = DALConn.NullValue(row("GoExpressAccountCode"))
            Ficha.CTTExpressoAuthenticationID = DALConn.NullValue(row("CTTExpressoAuthenticationID"))
            Ficha.CTTExpressoClientId = DALConn.NullValue(row("CTTExpressoClientId"))
            Ficha.CTTExpressoContractId = DALConn.NullValue(row("CTTExpressoContractId"))
            Ficha.CTTExpressoUserId = DALConn.NullValue(row("CTTExpressoUserId"))
            Ficha.FilialDestino = DALConn.NullValue(row("FilialDestino"))
            Ficha.Filial = DALConn.NullValue(row("Filial"))
            ' This column is assigned raw, with no DBNull test or helper. A null value reaches the
            ' property as DBNull.Value, and the implicit conversion then decides whether that is
            ' accepted.
            Ficha.UPSCustosExpedicao = row("UPSCustosExpedicao")
            ' CodigoAT and CentroCustos use NullValueString, a separate helper from NullValue, for
            ' their null handling.
            Ficha.CodigoAT = DALConn.NullValueString(row("CodigoAT"))
            Ficha.CentroCustos = DALConn.NullValueString(row("CentroCustos"))
            Ficha.PesoAuditado = DALConn.NullValue(row("PesoAuditado"))
            Ficha.TrackingURL = DALConn.NullValue(row("TrackingURL"))
            Ficha.NomeCliente = DALConn.NullValue(row("NomeCliente"))
            Ficha.NomeServico = DALConn.NullValue(row("NomeServico"))
            Ficha.FemaPro = DALConn.NullValue(row("FemaPro"))
            Ficha.NomeServicoFaturacao = DALConn.NullValue(row("NomeServicoFaturacao"))
            Ficha.PrecoManualFornecedor = DALConn.NullValue(row("PrecoManualFornecedor"))
            Ficha.PrecoManualTaxaCombustivel = DALConn.NullValue(row("PrecoManualTaxaCombustivel"))
            Ficha.AccessPointID = DALConn.NullValue(row("AccessPointID"))
            Ficha.AccessPointMoradaID = DALConn.NullValue(row("AccessPointMoradaID"))
            Ficha.EnvioUrgente = IIf(row("EnvioUrgente") Is DBNull.Value, False, row("EnvioUrgente"))
        End If

        ' Nothing is returned when the guard fails, so callers must test the result before using
        ' it. When a Ficha is returned, its child lists and objects are exactly what the DALConn
        ' helpers produced for each table.
        Return Ficha
    End Function

End Class
