Imports Classes
Imports Classes.Logistica
Imports DAL.Logistica

''' <summary>
''' Each test gives result tables to named procedures, calls one data-access method and checks the
''' parameters sent and how the rows map back into objects.
''' </summary>
Public Class LogisticaCaixasTests
    Inherits TesteLogistica

    Private ReadOnly Dal As dalCaixas = dalCaixas.GetInstance()

    <Fact>
    Public Sub Inserir_Alterar_Eliminar()
        Responder("Inserir_Caixa", Tabela("BarCode:String", {"B1"}))
        Dim c As New clsCaixa With {.Cliente = "C1", .Localizador = "L1", .Encomenda = "", .Posicao_Logistica = New clsPosicao_Logistica With {.Posicao_Logistica = ""},
                                    .Cliente_Final = New clsEnderecos With {.Codigo = "F1"}}
        Dal.Inserir(c)
        Assert.Equal("B1", c.BarCode)
        Recebeu("Inserir_Caixa", "Cliente", "C1", "Localizador", "L1", "Posicao_Logistica", Nothing, "Encomenda", Nothing, "Cliente_Final", "F1", "PedidoCliente", "", "Itens", "")

        c.Caixa = G1 : c.Numero = 7 : c.Data_Entrada = #2026-01-02#
        ' Unlike Inserir, Alterar sends the empty position as "". The unset Data_Saida and
        ' Observacoes go as Nothing.
        Dal.Alterar(c)
        Recebeu("Alterar_Caixa", "Caixa", G1, "Numero", 7, "Posicao_Logistica", "", "Data_Entrada", #2026-01-02#, "Data_Saida", Nothing, "Cliente_Final", "F1", "Observacoes", Nothing)

        Dal.Eliminar(G2)
        Recebeu("Eliminar_Caixa", "Caixa", G2)
    End Sub

    <Fact>
    Public Sub InserirEEliminarLista_NumaTransacao_ParamNoPrimeiroErro()
        Responder("Inserir_Caixa", Tabela("BarCode:String,Cliente:String", {"B1", "C1"}, {"B2", "C2"}))
        Dim lista As New List(Of clsCaixa) From {New clsCaixa With {.Cliente = "C1"}, New clsCaixa With {.Cliente = "C2"}}
        Dal.Inserir(lista)
        Assert.Equal({"B1", "B2"}, lista.Select(Function(x) x.BarCode))
        Dal.Eliminar(New List(Of Guid) From {G1, G2})
        ' The last Eliminar_Caixa call carries G2, so the items are sent in list order.
        Assert.Equal(G2, Chamada("Eliminar_Caixa").Valor("Caixa"))
        Assert.Equal({"Inserir_Caixa", "Inserir_Caixa", "Eliminar_Caixa", "Eliminar_Caixa"}, Procedimentos())

        Servidor.Limpar()
        ' When the first call of a kind fails, the second item is never sent, so only one call of
        ' each kind is recorded.
        FalharChamada("Inserir_Caixa", 1, Sub() Dal.Inserir(lista))
        FalharChamada("Eliminar_Caixa", 1, Sub() Dal.Eliminar(New List(Of Guid) From {G1, G2}))
        Assert.Equal({"Inserir_Caixa", "Eliminar_Caixa"}, Procedimentos())
    End Sub

    <Fact>
    Public Sub FiltrosDoCliente()
        ' Each getter returns one column from the rows for the client. For C1 these are L1, P1 and
        ' PL1.
        Dim f = Function() Tabela("Cliente:String,Localizador:String,PedidoCliente:String,PackingList:String", {"C1", "L1", "P1", "PL1"}, {Nothing, "L2", Nothing, "PL2"})
        Responder("verClienteLocalizadores", f())
        Responder("verClientePedidosCliente", f())
        Responder("verClientePackingLists", f())
        Responder("getClientePackingListEntradaCaixas", f())
        Assert.Equal({"L1"}, Dal.getClienteLocalizadores("C1", True))
        Recebeu("verClienteLocalizadores", "Cliente", "C1", "Saidas", True)
        ' An empty client is sent as Nothing, and the row with a null client answers it. Its null
        ' PedidoCliente makes the only result Nothing.
        Assert.Equal({Nothing}, Dal.getClientePedidos("", False))
        Recebeu("verClientePedidosCliente", "Cliente", Nothing, "Saidas", False)
        Assert.Equal({"PL1"}, Dal.getClientePackingLists("C1", False))
        ' A Nothing client likewise gets the second row, PL2.
        Assert.Equal({"PL2"}, Dal.getClientePackingListEntradaCaixas(Nothing))
    End Sub

    <Fact>
    Public Sub ClientesLocalizadorCaixas_AgrupaLocalizadoresSemDistinguirMaiusculas()
        Responder("ver_Caixas", Caixas({G1, "C1", "ab12", 1, "P-01", "F1"}, {G2, "C1", "AB12", 2, Nothing, Nothing}))
        Dim arvore = Dal.getClientesLocalizadorCaixas("C1", "ab12", Nothing, Nothing, False, #2026-01-01#, Nothing, "")
        ' With Saidas False the start date goes as Nothing even though one was given.
        Recebeu("ver_Caixas", "Cliente", "C1", "Saidas", False, "DataInicio", Nothing, "Pesquisa", Nothing)
        Dim cliente = Assert.Single(arvore)
        Assert.Equal("Nome C1", cliente.Nome)
        Dim loc = Assert.Single(cliente.Localizadores)
        Assert.Equal("AB12", loc.Localizador)
        Assert.Equal({"ab12", "AB12"}, loc.Caixas.Select(Function(x) x.Localizador))
        ' Position and final-client objects are built from the same row. A box with no
        ' final-client code gets Nothing rather than an empty object.
        Assert.Equal("Prat 1", loc.Caixas(0).Posicao_Logistica.Descricao)
        Assert.Equal("Final 1", loc.Caixas(0).Cliente_Final.Nome)
        Assert.Equal(2, loc.Caixas(1).Numero)
        Assert.Null(loc.Caixas(1).Cliente_Final)
        Assert.Equal(G3, loc.Caixas(1).PedidoExpedicao)
        Assert.Equal(#2026-01-03#, loc.Caixas(1).DataPicagem.Value)

        Dal.getClientesLocalizadorCaixas("C1", "ab12", Nothing, Nothing, True, #2026-01-01#, Nothing, "")
        ' With Saidas True the start date is sent and the Nothing end date goes as Nothing.
        Recebeu("ver_Caixas", "Saidas", True, "DataInicio", #2026-01-01#, "DataFim", Nothing)
    End Sub

    <Fact>
    Public Sub Lista_E_Ficha()
        Responder("ver_Caixas", Caixas({G1, "C1", "L1", 1, "P-01", "F1"}, {G2, "C2", "L2", 2, Nothing, Nothing}))
        ' Lista keeps only the C1/L1 box.
        Dim caixa = Assert.Single(Dal.Lista("C1", "L1"))
        Recebeu("ver_Caixas", "Cliente", "C1", "Localizador", "L1")
        Assert.Equal("Nome C1", caixa.ClienteNome)
        Assert.Equal("F1", caixa.Cliente_Final.Codigo)
        Assert.Equal(#2026-01-02#, caixa.Data_Entrada)

        Responder("ver_Caixa", Caixas({G1, "C1", "L1", 1, "P-01", "F1"}, {G2, "C2", "L2", 2, Nothing, Nothing}))
        ' Ficha returns the box whose Caixa matches the key, and Nothing when no row matches.
        Dim ficha = Dal.Ficha(G1)
        Assert.Equal(1, ficha.Numero)
        Assert.Equal("Prat 1", ficha.Posicao_Logistica.Descricao)
        Assert.Equal("Final 1", ficha.Cliente_Final.Nome)
        Assert.Equal(G3, ficha.PedidoExpedicao)
        Assert.Null(Dal.Ficha(G3))
    End Sub

    <Fact>
    Public Sub ListaPorPackingLists_UmaEntradaPorListaPedida_E_PedidoClienteCaixas()
        Dim t = Function() Tabela("PackingList:String,Localizador:String,Caixas:Int32,PedidoCliente:String", {"PL1", "L1", 3, "P1"}, {"pl1", "L2", 1, "P2"}, {"PL2", "L3", 4, "P1"})
        Responder("verClientePackingListsCaixas", t())
        ' The requested lists go as one XML parameter. The result has one entry per requested
        ' list, in request order, and PL9 gets an empty entry. Rows join without regard to case:
        ' PL1 and pl1 both fall under PL1, giving counts 3 and 1.
        Dim r = Dal.Lista("C1", New List(Of String) From {"PL1", "PL9"})
        Recebeu("verClientePackingListsCaixas", "Cliente", "C1", "PackingLists", "<PACKINGLISTS><PACKINGLIST>PL1</PACKINGLIST><PACKINGLIST>PL9</PACKINGLIST></PACKINGLISTS>")
        Assert.Equal({"PL1", "PL9"}, r.Select(Function(x) x.PackingList))
        Assert.Equal({3, 1}, r(0).Localizadores.Select(Function(x) x.NCaixas))
        Assert.Empty(r(1).Localizadores)
        ' A name with & and < is escaped, so the XML parses back to the same text.
        Dal.Lista("C1", New List(Of String) From {"A&B <1>"})
        Assert.Equal("A&B <1>", System.Xml.Linq.XElement.Parse(CStr(Chamada("verClientePackingListsCaixas").Valor("PackingLists"))).Value)

        Responder("verPedidoClienteCaixas", t())
        ' Only rows of the requested order are kept: P1 gives L1 and L3, with L3 holding 4 boxes.
        Dim p = Dal.PedidoClienteCaixas("C1", "P1")
        Recebeu("verPedidoClienteCaixas", "Cliente", "C1", "PedidoCliente", "P1")
        Assert.Equal({"L1", "L3"}, p.Select(Function(x) x.Localizador))
        Assert.Equal(4, p(1).NCaixas)
    End Sub

    <Fact>
    Public Sub Picagens_FalhamQuandoNenhumaLinhaMuda()
        ' Each scan procedure returns the Barcode rows it changed. For the unknown B9 no row comes
        ' back, so the method throws.
        Dim b = Function() Tabela("Barcode:String", {"B1"})
        Responder("RegistarCaixaPosicaoLogistica", b())
        Responder("PicarCaixa", b())
        Responder("InserirCaixaBarCode", b())
        Dal.RegistarPosicaoLogistica("B1", "P-01")
        Recebeu("RegistarCaixaPosicaoLogistica", "Posicao_Logistica", "P-01", "Barcode", "B1")
        Dal.PicarCaixa("B1")
        Dal.InserirCaixaBarcode("PL1", "P-01", "B1")
        Recebeu("InserirCaixaBarCode", "PackingList", "PL1", "PosicaoLogistica", "P-01", "Barcode", "B1")
        Assert.Equal("A caixa não existe!", Assert.Throws(Of Exception)(Sub() Dal.RegistarPosicaoLogistica("B9", "P-01")).Message)
        Assert.Throws(Of Exception)(Sub() Dal.PicarCaixa("B9"))
        Assert.Equal("A caixa não foi criada!", Assert.Throws(Of Exception)(Sub() Dal.InserirCaixaBarcode("PL1", "P-01", "B9")).Message)

        ' FinalizarPackingList does not throw for B9. It only passes the two arguments on.
        Dal.FinalizarPackingList("PL1", "B9")
        Recebeu("FinalizarPackingList", "PackingList", "PL1", "Barcode", "B9")
    End Sub

    <Fact>
    Public Sub LocalizadorPosicoes_E_CaixaLocalizadorPosicoes()
        Dim p = Function() Tabela("Posicao_Logistica:String,Descricao:String", {"P-01", "Prat 1"}, {"P-02", "Prat 2"})
        Responder("getLocalizadorPosicoes", p())
        ' Both lookups map Posicao_Logistica and Descricao in row order. The second is keyed by
        ' barcode alone.
        Assert.Equal({"Prat 1", "Prat 2"}, Dal.LocalizadorPosicoes("C1", "L1").Select(Function(x) x.Descricao))
        Recebeu("getLocalizadorPosicoes", "Cliente", "C1", "Localizador", "L1")
        Responder("getCaixaLocalizadorPosicoes", p())
        Assert.Equal("P-02", Dal.CaixaLocalizadorPosicoes("B1")(1).Posicao_Logistica)
        Recebeu("getCaixaLocalizadorPosicoes", "Barcode", "B1")
    End Sub

    <Fact>
    Public Sub PackingListsPorEnviar_AgrupadasComBarcodesDistintos_E_Envio()
        Responder("getPackingListNotSend", Tabela("PackingList:String,Data:DateTime,Barcode:String",
                                                  {"PL1", #2026-02-01#, "B1"}, {"PL1", #2026-02-05#, "B1"}, {"PL1", #2026-02-01#, "B2"}, {"PL2", #2026-02-03#, "B3"}))
        ' Rows are grouped by packing list in order of first appearance, and a repeated barcode
        ' appears once: PL1 gives B1 and B2. PL1's DataEntrada is 2026-02-01, the date of its
        ' first row and also its earliest.
        Dim r = Dal.getPackingListNotSend("C1")
        Recebeu("getPackingListNotSend", "Cliente", "C1")
        Assert.Equal({"PL1", "PL2"}, r.Select(Function(x) x.PackingList))
        Assert.Equal({"B1", "B2"}, r(0).Barcodes)
        Assert.Equal(#2026-02-01#, r(0).DataEntrada)
        Assert.Equal(#2026-02-03#, r(1).DataEntrada)

        Dal.setPackingListsSendData("C1", New List(Of String) From {"PL1", "PL2"})
        ' The packing lists go as one XML parameter. Barcode and order pairs become nested
        ' elements inside one root.
        Recebeu("setPackingListsSendData", "Cliente", "C1", "PackingList", "<PACKINGLISTS><PACKINGLIST>PL1</PACKINGLIST><PACKINGLIST>PL2</PACKINGLIST></PACKINGLISTS>")
        Dal.saveBarcodePedidoCliente("C1", New List(Of BarCodePedidoCliente) From {New BarCodePedidoCliente With {.Barcode = "B1", .PedidoCliente = "P1"}, New BarCodePedidoCliente With {.Barcode = "B2", .PedidoCliente = "P2"}})
        Recebeu("saveBarcodePedidoCliente", "Cliente", "C1", "BarCodesPedidosCliente",
                "<BarcodesPedidoCliente><BarcodePedidoCliente><Barcode>B1</Barcode><PedidoCliente>P1</PedidoCliente></BarcodePedidoCliente>" &
                "<BarcodePedidoCliente><Barcode>B2</Barcode><PedidoCliente>P2</PedidoCliente></BarcodePedidoCliente></BarcodesPedidoCliente>")
        ' & and < inside values are escaped, so each parameter parses back to the original text.
        Dal.setPackingListsSendData("C1", New List(Of String) From {"A&B <1>"})
        Assert.Equal("A&B <1>", System.Xml.Linq.XElement.Parse(CStr(Chamada("setPackingListsSendData").Valor("PackingList"))).Value)
        Dal.saveBarcodePedidoCliente("C1", New List(Of BarCodePedidoCliente) From {New BarCodePedidoCliente With {.Barcode = "B&1", .PedidoCliente = "P<1>"}})
        Assert.Equal("B&1P<1>", System.Xml.Linq.XElement.Parse(CStr(Chamada("saveBarcodePedidoCliente").Valor("BarCodesPedidosCliente"))).Value)
    End Sub

    <Fact>
    Public Sub EntradaCaixas_PackingListPorParametroDeSaida_ErrosComoLinhas()
        ' The first result's rows come back as per-box errors. The PackingList given in the second
        ' result ends up on the entrada object. The boxes are sent as XML.
        Responder("InserirEntradaCaixas", Tabela("Barcode:String,Erro:String", {"B1", "repetida"}), Tabela("PackingList:String", {"PL7"}))
        Dim entrada As New EntradaCaixas With {.Cliente = "C1", .Caixas = New List(Of EntradaCaixa) From {New EntradaCaixa With {.Barcode = "B1"}}}
        Assert.Equal("repetida", Assert.Single(Dal.InserirEntradaCaixas(entrada)).Erro)
        Assert.Equal("PL7", entrada.PackingList)
        Dim c = Recebeu("InserirEntradaCaixas", "Cliente", "C1")
        Assert.Contains("<Barcode>B1</Barcode>", CStr(c.Valor("Caixas")))

        Responder("CriarPackingListCaixas", Tabela("Cliente:String,PackingList:String", {"C1", "PL8"}, {"C2", "PL9"}))
        ' The packing list of the row for the requested client is returned: C1 gives PL8.
        Assert.Equal("PL8", Dal.CriarPackingListCaixas("C1"))

        Responder("getEntradaStocksReport", Tabela("PackingList:String,Barcode:String", {"PL1", "B1"}, {"PL2", "B2"}))
        ' Both report methods return a raw DataTable limited to the packing list: PL2 gives the B2
        ' row and PL1 two rows.
        Assert.Equal(Of Object)("B2", Dal.getEntradaStockReportDados("PL2").Rows(0)("Barcode"))
        Responder("getPackingListaEntradaCaixas", Tabela("PackingList:String,Barcode:String", {"PL1", "B1"}, {"PL1", "B3"}))
        Assert.Equal(2, Dal.getPackingListaEntradaCaixas("PL1").Rows.Count)
    End Sub

    <Fact>
    Public Sub EntradasCaixa_PackingLists_Caixas_Abrir()
        Responder("getClientePackingListsEntradaCaixas", Tabela("Cliente:String,PackingList:String,Data:DateTime", {"C1", "PL1", #2026-03-01#}, {"C1", "PL2", #2026-03-02#}, {"C2", "PL3", #2026-03-03#}))
        ' Packing lists come back for C1 only, each with its date. Boxes come back for PL2 only.
        Assert.Equal({("PL1", #2026-03-01#), ("PL2", #2026-03-02#)}, EntradasCaixa.GetInstance().getClientePackingListsEntradaCaixas("C1").Select(Function(p) (p.PackingList, p.Data)))
        Responder("getClienteCaixasEntradaCaixas", Tabela("PackingList:String,Barcode:String,Localizador:String", {"PL1", "B1", "L1"}, {"PL2", "B2", "L2"}))
        Assert.Equal(("B2", "L2"), EntradasCaixa.GetInstance().getClienteCaixasEntradaCaixas("PL2").Select(Function(c) (c.Barcode, c.Localizador)).Single())
        EntradasCaixa.GetInstance().AbrirPackingList("PL1")
        Recebeu("AbrirPackingList", "PackingList", "PL1")
    End Sub

    <Fact>
    Public Sub ModelosLogistica_EnviaONomeDoTipo()
        Responder("getLogisticaModelos", Tabela("Modelo:String,Tipo:String,Nome:String", {"M1", "EntradaCaixas", "a"}, {"M2", "ExportacaoStock", "b"}, {"M3", "ExportacaoStock", "c"}))
        ' The enum goes as its name, "ExportacaoStock", and only models of that type return: M2
        ' and M3.
        Assert.Equal({"M2", "M3"}, ModelosLogistica.GetInstance().getModelosEntradaCaixas(TiposModelosLogistica.ExportacaoStock).Select(Function(m) m.Modelo))
        Recebeu("getLogisticaModelos", "Tipo", "ExportacaoStock")
    End Sub

    <Fact>
    Public Sub PosicoesLogisticas_Inserir_Alterar_Eliminar_Lista_Ficha()
        Dim dal = dalPosicoes_Logisticas.GetInstance()
        ' An empty Descricao is sent as Nothing on insert.
        dal.Inserir(New clsPosicao_Logistica With {.Posicao_Logistica = "P-01", .Descricao = ""})
        Recebeu("Inserir_Posicao_Logistica", "Posicao_Logistica", "P-01", "Descricao", Nothing)
        dal.Alterar(New clsPosicao_Logistica With {.Posicao_Logistica = "P-01", .Descricao = "Prat 1"})
        Recebeu("Alterar_Posicao_Logistica", "Posicao_Logistica", "P-01", "Descricao", "Prat 1")
        dal.Eliminar("P-01")
        Recebeu("Eliminar_Posicao_Logistica", "Posicao_Logistica", "P-01")

        Dim p = Function() Tabela("Posicao_Logistica:String,Descricao:String", {"P-01", "Prat 1"}, {"P-02", "Prat 2"})
        Responder("ver_Posicoes_Logisticas", p())
        Assert.Equal(2, dal.Lista().Count)
        Responder("ver_Posicao_Logistica", p())
        Assert.Equal("Prat 2", dal.Ficha("P-02").Descricao)
        Recebeu("ver_Posicao_Logistica", "Posicao_Logistica", "P-02")
        ' Ficha returns Nothing for a position with no row.
        Assert.Null(dal.Ficha("P-09"))
    End Sub
End Class
