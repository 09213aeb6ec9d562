Imports Classes
Imports DAL

''' <summary>Waybills: reading one, look-ups, state changes, lists, history and search (dalCartas_Porte).</summary>
Public Class CartasPorteLeituraTests
    Inherits CartasPorteBase

    ''' <summary>
    ''' A single shared instance obtained from GetInstance serves every test in this class.
    ''' </summary>
    Private Shared ReadOnly Dal As dalCartas_Porte = dalCartas_Porte.GetInstance()
    ''' <summary>
    ''' A fixed GUID lets the expected waybill IDs be written as G.ToString(), since the DAL gives
    ''' them back as text.
    ''' </summary>
    Private Shared ReadOnly G As New Guid("0f8fad5b-d9cb-469f-a165-70867728950e")
    ''' <summary>
    ''' D1 has a time of day and D2 is midnight, so each date assertion shows which result set the
    ''' value came from.
    ''' </summary>
    Private Shared ReadOnly D1 As Date = #2026-03-02 10:30:00#, D2 As Date = #2026-03-09#

    <Fact>
    Public Sub Ficha_PorNumeroESerie_CarregaCadaResultado()
        ' Eleven result sets are supplied in order: waybill, packages, extras, COD, DAC, states,
        ' alerts, audits, claim, claim attachments and access-point address. The package set also
        ' has a row for waybill 8 so that matching by number can be checked.
        ResponderFicha("ver_Carta_Porte", Cartas({"ID", G, "CartaPorte", "A-7", "Carta_Porte", 7, "Serie", "A", "Total_Kgs", 2.5D, "Tipo", "N", "Data", D1}),
            Pacotes({7, "A", 1S, 2D}, {7, "A", 2S, 3D}, {8, "A", 1S, 9D}),
            Tabela("Extra:String,Valor:Decimal", {"SAB", 4D}),
            Tabela("Carta_Porte:Int32,Caso:Boolean", {7, True}),
            Tabela("Carta_Porte:Int32,DAC:String", {7, "D1"}),
            Tabela("Estado:String,Data:DateTime", {"ENT", D2}),
            Tabela("Alerta:Byte", {CByte(2)}),
            Tabela("Barcode:String,Peso:Decimal", {"B1", 2.5D}),
            Tabela("Numero:Int32,Tipos_PacotePacote:String,TiposReclamacaoTipo:Int16", {55, "CX", 3S}),
            Tabela("Nome:String", {"foto.jpg"}),
            Tabela("Morada:Guid,Nome:String", {G, "Loja"}))
        Dim cp = Dal.Ficha(7, "A")
        Recebeu("ver_Carta_Porte", "Carta_Porte", 7, "Serie", "A")
        ' The ID column is read as a Guid and stored on the object as its string form.
        Assert.Equal({G.ToString(), "A-7", "A"}, {cp.ID, cp.CartaPorte, cp.Serie})
        Assert.Equal({7D, 2.5D}, {cp.Carta_Porte, cp.Total_Kgs})
        ' The one-letter Tipo column becomes a Char.
        Assert.Equal("N"c, cp.Tipo)
        Assert.Equal(D1, cp.Data)
        ' Only the two package rows of waybill 7, series A, are attached, with weights 2 and 3.
        ' The row for waybill 8 with weight 9 is left out.
        Assert.Equal({2D, 3D}, cp.Pacotes.Select(Function(p) p.Peso))
        Assert.Equal(4D, Assert.Single(cp.Extras).Valor)
        ' Cods and Dacs are single objects filled from the fourth and fifth result sets, not
        ' lists.
        Assert.True(cp.Cods.Caso)
        Assert.Equal("D1", cp.Dacs.DAC)
        Assert.Equal(D2, Assert.Single(cp.Estados).Data)
        Assert.Equal(CByte(2), Assert.Single(cp.Alertas).Alerta)
        Assert.Equal(2.5D, Assert.Single(cp.Auditorias).Peso)
        ' The claim is built from the ninth set. Its package type and claim type become nested
        ' objects, and its attachments come from the tenth set.
        Assert.Equal(55, cp.Reclamacao.Numero)
        Assert.Equal("CX", cp.Reclamacao.TipoEmbalagem.Pacote)
        Assert.Equal(3S, cp.Reclamacao.Tipo.Tipo)
        Assert.Equal("foto.jpg", Assert.Single(cp.Reclamacao.Anexos).Nome)
        Assert.Equal(G, cp.AccessPointMorada.Morada)
        ' NULL columns: payer falls back to RemetentePaga, flags to False.
        Assert.Equal(PagamentoPortesTipo.RemetentePaga, cp.PagamentoPortes)
        Assert.False(cp.EntregaSabado)
        ' A series with no matching waybill gives Nothing, not an empty object, so callers must
        ' check before use.
        Assert.Null(Dal.Ficha(7, "B"))
    End Sub

    <Fact>
    Public Sub FichaNumero_PrecisaDeOnzeResultados()
        ResponderFicha("verCartaPorteNumero", Cartas({"CartaPorte", "A-7", "Carta_Porte", 7, "Tipo_Destinatario", "E", "PagamentoPortes", 1}))
        Dim cp = Dal.FichaNumero("A-7")
        Recebeu("verCartaPorteNumero", "CartaPorte", "A-7")
        Assert.Equal(7, cp.Carta_Porte)
        Assert.Equal("E"c, cp.Tipo_Destinatario)
        ' The stored payer value 1 maps to PagamentoPortesTipo.Origem.
        Assert.Equal(PagamentoPortesTipo.Origem, cp.PagamentoPortes)
        ' With empty companion sets the package list is empty rather than Nothing, but the claim
        ' stays Nothing.
        Assert.Empty(cp.Pacotes)
        Assert.Null(cp.Reclamacao)
        ' If only the waybill result set comes back, FichaNumero gives Nothing instead of a partly
        ' filled waybill.
        Responder("verCartaPorteNumero", Cartas({"CartaPorte", "A-7"}))
        Assert.Null(Dal.FichaNumero("A-7"))
    End Sub

    <Fact>
    Public Sub Ficha_PorID_CarregaPacotesEstadosEMorada()
        ' The ID overload reads only four result sets: waybill, packages, states and address.
        Responder("ver_Carta_Porte_ID", Cartas({"ID", G, "Carta_Porte", 7, "Serie", "A", "Total", 12.5D, "EntregaSabado", True}),
                  Pacotes({7, "A", 1S, 2D}), Tabela("Estado:String,Data:DateTime", {"ENT", D1}), Tabela("Morada:Guid,Nome:String", {G, "Loja"}))
        Dim cp = Dal.Ficha(G.ToString())
        Recebeu("ver_Carta_Porte_ID", "ID", G)
        Assert.Equal(12.5D, cp.Total)
        Assert.True(cp.EntregaSabado)
        ' No payer value is supplied here and the result is Origem, whereas Ficha(7, "A") falls
        ' back to RemetentePaga.
        Assert.Equal(PagamentoPortesTipo.Origem, cp.PagamentoPortes)
        Assert.Equal(2D, Assert.Single(cp.Pacotes).Peso)
        Assert.Equal("ENT", Assert.Single(cp.Estados).Estado)
        Assert.Equal("Loja", cp.AccessPointMorada.Nome)
        ' A GUID with no waybill gives Nothing.
        Assert.Null(Dal.Ficha(Guid.NewGuid().ToString()))
    End Sub

    <Fact>
    Public Sub Ficha2_TiraOSufixoDoVolume()
        Responder("ver_Carta_Porte_Validacao", Cartas({"ID", G, "Carta_Porte", 22933, "Serie", "A", "Valor", 3.5D, "CodigoAT", "AT1"}))
        Dim cp = Dal.Ficha2("22933-1")
        ' The volume suffix "-1" is cut off, so only "22933" is sent, and it is sent as text.
        Recebeu("ver_Carta_Porte_Validacao", "Carta_Porte", "22933")
        Assert.Equal({G.ToString(), "A", "AT1"}, {cp.ID, cp.Serie, cp.CodigoAT})
        Assert.Equal(3.5D, cp.Valor)
        ' For the input "5" the expected result is Nothing, so callers of Ficha2 must handle a
        ' missing waybill.
        Assert.Null(Dal.Ficha2("5"))
    End Sub

    <Fact>
    Public Sub CarregarCODsEDACs_SoSubstituemQuandoHaLinha()
        ' One table shape holds both COD and DAC columns. The NULL cells check that missing values
        ' map to Nothing.
        Dim t = Tabela("Carta_Porte:Int32,Serie:String,Data_Entrada:DateTime,Meio_Pagamento_Entrada:String,Meio_Pagamento_Saida:String,Caso:Boolean," &
                       "Observacoes:String,Documento_Assinado:Boolean,Data_Entrega_Cliente:DateTime,Assinatura:String,ID_Envio:Guid", {7, "A", D1, "MB", Nothing, True, Nothing, Nothing, Nothing, Nothing, G})
        Responder("ver_Carta_Porte_COD", t)
        ' A copy is needed because a DataTable can belong to only one DataSet at a time.
        Responder("ver_Carta_Porte_DAC", t.Copy())
        Dim cp As New clsCartas_Porte With {.Carta_Porte = 7, .Serie = "A"}
        ' Both loaders are shared methods that fill the waybill passed in, rather than returning a
        ' new object.
        dalCartas_Porte.Carregar_CODs(cp)
        dalCartas_Porte.Carregar_DACs(cp)
        Recebeu("ver_Carta_Porte_DAC", "Carta_Porte", 7, "Serie", "A")
        ' A NULL payment method stays Nothing; it is not turned into an empty string.
        Assert.Equal({"MB", Nothing}, {cp.Cods.Meio_Pagamento_Entrada, cp.Cods.Meio_Pagamento_Saida})
        Assert.Equal(D1, cp.Cods.Data_Entrada)
        Assert.Equal(G, cp.Dacs.ID_Envio)
        Assert.True(cp.Dacs.Caso)
        Dim cods = cp.Cods
        cp.Serie = "B"
        ' With series B no row matches, so the reload keeps the Cods object loaded earlier instead
        ' of clearing it.
        dalCartas_Porte.Carregar_CODs(cp)
        Assert.Same(cods, cp.Cods)
    End Sub

    <Fact>
    Public Sub Pesquisas_PorNumeroExternoEPorCodigo()
        Responder("PesquisaNumeroCartaPorteExt", Tabela("Serie:String,Carta_Porte:Int32,CartaPorte:String,Numero_Carta_Porte_Ext:String", {"A", 7, "A-7", "1Z9"}))
        Dim cp = Dal.PesquisaNumeroCartaPorteExt("1Z9", "")
        ' An empty company string is sent as NULL.
        Recebeu("PesquisaNumeroCartaPorteExt", "Numero_Carta_Porte_Ext", "1Z9", "Empresa", Nothing)
        Assert.Equal({"A", "7", "A-7"}, {cp.Serie, CStr(cp.Carta_Porte), cp.CartaPorte})
        ' An unknown external number gives Nothing.
        Assert.Null(Dal.PesquisaNumeroCartaPorteExt("X", "UPS"))

        Responder("PesquisaCartaPorteID", Tabela("ID:Guid,CartaPorte:String", {G, "A-7"}))
        ' PesquisaCartaPorteID gives back the ID as text.
        Assert.Equal(G.ToString(), Dal.PesquisaCartaPorteID("A-7").ID)
        Assert.Null(Dal.PesquisaCartaPorteID("A-8"))
    End Sub

    <Fact>
    Public Sub ConsultasPorPacoteOuAWB_NuloDaNothing()
        ' Each one-column table stands for a single scalar result of its procedure.
        Responder("getCartaPorteFromPacote", Tabela("R:String", {"A-7"}))
        Responder("getServicoFromPacote", Tabela("R:String", {"24H"}))
        Responder("getCartaPorteID", Tabela("R:Guid", {G}))
        Responder("getCartaPorte_ID", Tabela("R:Guid", {G}))
        Responder("getTaxaCombustivelAWB", Tabela("R:Int32", {12}))
        Responder("getCartaPorteFilialFema", Tabela("R:String", New Object() {Nothing}))
        Assert.Equal("A-7", Dal.getCartaPorteFromPacote("P1"))
        Recebeu("getCartaPorteFromPacote", "CartaPorte", "P1")
        ' getServicoFromAWB is answered by the getServicoFromPacote procedure.
        Assert.Equal("24H", Dal.getServicoFromAWB("A-7"))
        Assert.Equal(G.ToString(), Dal.getCartaPorteID("C1", "A-7"))
        Recebeu("getCartaPorteID", "Cliente", "C1", "CartaPorte", "A-7")
        Assert.Equal(G, Dal.getCartaPorte_ID("A-7"))
        ' The Int32 value 12 comes back as the string "12", typed as Object.
        Assert.Equal(Of Object)("12", Dal.Ver_Taxa_Combustivel_AWB("A-7"))
        ' A NULL scalar gives Nothing.
        Assert.Null(Dal.Ver_Filial_AWB("A-7"))
        Servidor.Limpar()
        ' With no result, the string look-up gives Nothing and the Guid look-up gives Guid.Empty
        ' instead of throwing.
        Assert.Null(Dal.getCartaPorteFromPacote("P1"))
        Assert.Equal(Guid.Empty, Dal.getCartaPorte_ID("A-7"))
    End Sub

    <Fact>
    Public Sub AlterarEstado_CadaFormaChamaOSeuProcedimento()
        ' The six-argument form with a date goes to the _Operador_Data procedure and sends every
        ' value, Data included.
        Dal.Alterar_Estado(7, "A", "ENT", "ok", "op", D1)
        Recebeu("Alterar_Carta_Porte_Estado_Operador_Data", "Carta_Porte", 7, "Serie", "A", "Estado", "ENT", "Observacoes", "ok", "Operador", "op", "Data", D1)
        ' The five-argument AlterarEstado with an operator goes to the _Operador procedure.
        Dal.AlterarEstado(7, "A", "ENT", "ok", "op")
        Recebeu("Alterar_Carta_Porte_Estado_Operador", "Carta_Porte", 7, "Estado", "ENT", "Operador", "op")
        ' Without an operator, AlterarEstado uses the plain procedure with number, series, state
        ' and remarks.
        Dal.AlterarEstado(7, "A", "TRA", "x")
        Recebeu("Alterar_Carta_Porte_Estado", "Carta_Porte", 7, "Serie", "A", "Estado", "TRA", "Observacoes", "x")
        ' Nothing remarks are sent as NULL.
        Dal.AlterarEstado(7, "A", "TRA", Nothing)
        Recebeu("Alterar_Carta_Porte_Estado", "Carta_Porte", 7, "Observacoes", Nothing)
        ' The four-argument Alterar_Estado reaches the same plain procedure as AlterarEstado.
        Dal.Alterar_Estado(8, "B", "ENT", Nothing)
        Recebeu("Alterar_Carta_Porte_Estado", "Carta_Porte", 8, "Serie", "B", "Estado", "ENT", "Observacoes", Nothing)
        ' In this five-argument overload the validation code comes before the state, and the
        ' _Validacao procedure is used.
        Dal.Alterar_Estado(7, "A", "V", "ENT", "ok")
        Recebeu("Alterar_Carta_Porte_Estado_Validacao", "Carta_Porte", 7, "Validacao", "V", "Estado", "ENT", "Observacoes", "ok")
    End Sub

    <Fact>
    Public Sub Anular_PedidoAnulacao_FecharEFechoDoDia()
        Dal.Anular(7, "A", "C1", "op")
        Recebeu("Anular_CP", "Carta_Porte", 7, "Serie", "A", "Cliente", "C1", "Operador", "op")
        ' Guid.Empty and an empty number are both sent as NULL, so the client alone identifies the
        ' cancellation.
        Dal.AnularCPCliente(Guid.Empty, "", "C1")
        Recebeu("AnularCPCliente", "ID", Nothing, "Numero", Nothing, "Cliente", "C1")
        ' A Nothing client is sent as NULL.
        Dal.AnularCPCliente(G, "A-7", Nothing)
        Recebeu("AnularCPCliente", "ID", G, "Numero", "A-7", "Cliente", Nothing)
        Dal.PedidoAnulacaoCartaPorteCliente(G, "C1")
        Recebeu("PedidoAnulacaoCartaPorteCliente", "CartaPorte", G, "Cliente", "C1")
        Dal.Fechar_Dia("C1", "op")
        Recebeu("Fechar_Dia", "Cliente", "C1", "Operador", "op")
        Responder("Ver_Carta_Porte_Fecho", Tabela("Cliente:String,Pacotes:Int32", {"C1", 3}, {"C2", 4}))
        ' Fecho_Dia returns the procedure's table as is. Its first row is C1 with 3 packages.
        Assert.Equal(3, Dal.Fecho_Dia("C1", D2).Rows(0)("Pacotes"))
        Recebeu("Ver_Carta_Porte_Fecho", "Cliente", "C1", "Data", D2)
    End Sub

    <Fact>
    Public Sub Lista_MapeiaCadaLinhaComOIDComoTexto()
        ' The second row has only a number, so it checks how NULL columns are mapped.
        Responder("ver_Cartas_Porte", Cartas({"ID", G, "Carta_Porte", 7, "Tipo", "N", "Total_Kgs", 2.5D, "Total_Pacotes", 2S}, {"Carta_Porte", 8}))
        Dim l = Dal.Lista()
        ' A row without an ID maps to Nothing, not to an empty string.
        Assert.Equal({G.ToString(), Nothing}, l.Select(Function(c) c.ID))
        Assert.Equal({7, 8}, l.Select(Function(c) c.Carta_Porte))
        Assert.Equal(2.5D, l(0).Total_Kgs)
        Assert.Equal(2S, l(0).Total_Pacotes)
        Assert.Equal("N"c, l(0).Tipo)
    End Sub

    <Fact>
    Public Sub ListaUPS_LeOServicoDaEmpresa()
        ' The Empresa_Servico column fills Servico_UPS.
        Responder("Ver_CP_UPS", Cartas({"ID", G, "Carta_Porte", 7, "Empresa_Servico", "Express", "Valor", 3D}))
        Dim u = Assert.Single(Dal.Lista_UPS())
        Assert.Equal({G.ToString(), "Express"}, {u.ID, u.Servico_UPS})
        Assert.Equal(3D, u.Valor)
    End Sub

    <Fact>
    Public Sub Historicos_Abertas_DevolvemOPrimeiroResultado()
        ' The same two-row table, C1 with N 1 and C2 with N 2, answers six procedures.
        For Each p In {"Ver_CP_Data", "Ver_CP_Data_Cliente", "Ver_CP_Data_Cliente_Pag", "Ver_CP_Cliente", "Ver_CP_Destinatario", "Ver_CP_Abertas_Cliente"}
            Responder(p, Tabela("Cliente:String,N:Int32", {"C1", 1}, {"C2", 2}))
        Next
        ' The date-only overload returns both rows. The customer overloads below are expected to
        ' give one row each; for example, C2 gives N = 2.
        Assert.Equal(2, Dal.Historico(D1, D2).Rows.Count)
        Recebeu("Ver_CP_Data", "DataInicio", D1, "DataFim", D2)
        Assert.Equal(1, Dal.Historico("C1", D1, D2).Rows.Count)
        Recebeu("Ver_CP_Data_Cliente", "Cliente", "C1", "DataInicio", D1, "DataFim", D2)
        Assert.Equal(2, Dal.Historico("C2", D1, D2, 3S, 20S).Rows(0)("N"))
        Recebeu("Ver_CP_Data_Cliente_Pag", "Cliente", "C2", "Pagina", 3S, "Numero_Registos", 20S)
        Assert.Equal(1, Dal.HistoricoCartaPorte("C1", "A-7").Rows.Count)
        Recebeu("Ver_CP_Cliente", "Cliente", "C1", "CartaPorte", "A-7")
        Assert.Equal(1, Dal.HistoricoDestinatario("C1", D1, D2, "Ana").Rows.Count)
        ' Only the end date and the recipient are checked here, along with the customer.
        Recebeu("Ver_CP_Destinatario", "Cliente", "C1", "DataFim", D2, "Destinatario", "Ana")
        Assert.Equal(1, Dal.Abertas("C2").Rows.Count)
        Recebeu("Ver_CP_Abertas_Cliente", "Cliente", "C2")
    End Sub

    <Fact>
    Public Sub Pesquisa_EscreveOsTotaisDaPaginacao()
        ' Every row carries the paging totals, 135 items and page 3, and Pesquisa copies them into
        ' p.Paginacao.
        Responder("PesquisaCartasPorte", Cartas({"ID", G, "CartaPorte", "A-7", "Total_Kgs", 2.5D, "Data", D1, "TotalItems", 135, "PageNumber", 3},
                                                {"CartaPorte", "A-8", "TotalItems", 135, "PageNumber", 3}))
        Dim p As New PesquisaCartasPorte With {.Cliente = "C1", .Data_Inicio = D1, .Referencia = "R1"}
        Dim l = Dal.Pesquisa(p)
        ' The filter object is sent as XML in a single Parametros parameter.
        Assert.Contains("<Referencia>R1</Referencia>", CStr(Chamada("PesquisaCartasPorte").Valor("Parametros")))
        Assert.Equal({"A-7", "A-8"}, l.Select(Function(c) c.CartaPorte))
        Assert.Equal(2.5D, l(0).Total_Kgs)
        Assert.Equal(D1, l(0).Data)
        Assert.Equal({135, 3}, {p.Paginacao.TotalItems, p.Paginacao.PageNumber})
        ' No rows: the totals of the previous search are reset.
        Servidor.Limpar()
        Assert.Empty(Dal.Pesquisa(p))
        ' PageNumber is reset to 1, not 0, while TotalItems goes to 0.
        Assert.Equal({0, 1}, {p.Paginacao.TotalItems, p.Paginacao.PageNumber})
    End Sub

    <Fact>
    Public Sub getCartaPorteLogs_PorSerieENumeroOuPorID()
        ' The third row belongs to waybill 8 and is expected to be left out.
        Responder("getCartaPorteLogs", Tabela("Serie:String,Carta_Porte:Int32,Operador:String", {"A", 7, "ana"}, {"A", 7, "rui"}, {"A", 8, "rui"}))
        Assert.Equal({"ana", "rui"}, Dal.getCartaPorteLogs("A", 7).Select(Function(x) x.Operador))
        Recebeu("getCartaPorteLogs", "Serie", "A", "Carta_Porte", 7)
        ' The GUID overload uses a separate procedure keyed only by ID.
        Responder("getCartaPorteIDLogs", Tabela("ID:Guid,Data:DateTime", {G, D1}))
        Assert.Equal(D1, Assert.Single(Dal.getCartaPorteLogs(G)).Data)
        Recebeu("getCartaPorteIDLogs", "ID", G)
    End Sub
End Class
