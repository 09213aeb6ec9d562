Imports System.Data.SqlClient
Imports Classes
Imports Classes.Logistica
Imports DAL.Logistica

Public Class LogisticaPedidosExpedicaoTests
    Inherits TesteLogistica

    Private ReadOnly Dal As dalPedidos_Expedicao = dalPedidos_Expedicao.GetInstance()

    ''' <summary>
    ''' Builds an order with two localizer lines, only the second tied to order P1, so each insert
    ''' sends two line calls. valor sets ValorCobranca.
    ''' </summary>
    Private Shared Function Pedido(referencia As String, Optional valor As Decimal? = Nothing) As clsPedido_Expedicao
        Return New clsPedido_Expedicao With {
            .Morada = New clsMorada With {.Nome = "Dest " & referencia}, .Cliente = New clsUtilizadores With {.Username = "C1"}, .Referencia = referencia,
            .Operador = "op", .ValorCobranca = valor, .Observacoes = "",
            .LocalizadorNCaixas = New List(Of clsLocalizadorNCaixas) From {
                New clsLocalizadorNCaixas With {.Localizador = "L1", .NCaixas = 2},
                New clsLocalizadorNCaixas With {.Localizador = "L2", .NCaixas = 1, .PedidoCliente = "P1"}}}
    End Function

    ''' <summary>
    ''' The Moradas_ and Utilizadores_ prefixed columns fill the nested address and client. The
    ''' second row has a null collection amount.
    ''' </summary>
    Private Shared Function Pedidos() As DataTable
        Return Tabela("Pedido_Expedicao:Guid,Numero:Int64,Referencia:String,ValorCobranca:Decimal,Moradas_Morada:Guid,Moradas_Nome:String,Utilizadores_Username:String",
                      {G1, 41L, "R1", 12.5D, G3, "Dest R1", "C1"}, {G2, 42L, "R2", Nothing, G3, "Dest R2", "C2"})
    End Function

    <Fact>
    Public Sub Inserir_MoradaPedidoELocalizadores_NumeroDeVolta()
        ' Inserir runs the address first, then the order, then one call per localizer line. The
        ' Numero returned for the order is written back into it.
        Responder("Inserir_Pedido_Expedicao", Tabela("Numero:Int64", {41L}))
        Dim p = Pedido("R1")
        Dal.Inserir(p)
        Assert.Equal(41L, p.Numero)
        Assert.Equal({"Inserir_Morada", "Inserir_Pedido_Expedicao", "Inserir_Pedido_Expedicao_Localizador_NCaixa", "Inserir_Pedido_Expedicao_Localizador_NCaixa"}, Procedimentos())
        ' The address key, unset in Pedido, has a value after Inserir, and the order call refers
        ' to that same key.
        Recebeu("Inserir_Morada", "Morada", p.Morada.Morada.Value, "Nome", "Dest R1")
        Recebeu("Inserir_Pedido_Expedicao", "Pedido_Expedicao", p.Pedido_Expedicao, "Cliente", "C1", "Morada", p.Morada.Morada.Value, "Referencia", "R1",
                "SemExpedicao", False, "Operador", "op", "CobrancaDinheiro", False, "Observacoes", Nothing)
        ' A line with no PedidoCliente sends an empty string, not Nothing.
        Assert.Equal(Of Object)("", Servidor.Chamadas(2).Valor("PedidoCliente"))
        Recebeu("Inserir_Pedido_Expedicao_Localizador_NCaixa", "Pedido_Expedicao", p.Pedido_Expedicao, "Cliente", "C1", "Localizador", "L2", "NCaixas", 1, "PedidoCliente", "P1")

        Dal.Inserir(Pedido("R2", 12.5D))
        Recebeu("Inserir_Pedido_Expedicao", "ValorCobranca", 12.5D)
    End Sub

    <Fact>
    Public Sub InserirLista_UmaTransacao_NumeroDeCadaPedido()
        ' For a list, each order's Numero comes from the row whose Referencia matches it: R1 gets
        ' 41 and R2 gets 42.
        Dim numeros = Sub() Responder("Inserir_Pedido_Expedicao", Tabela("Referencia:String,Numero:Int64", {"R1", 41L}, {"R2", 42L}))
        numeros()
        Dim lista As New List(Of clsPedido_Expedicao) From {Pedido("R1"), Pedido("R2")}
        Dal.Inserir(lista)
        Assert.Equal({41L, 42L}, lista.Select(Function(x) x.Numero))
        ' Each order makes four calls (address, order and two lines), so two orders make 8.
        Assert.Equal(8, Procedimentos().Length)
        Recebeu("Inserir_Pedido_Expedicao_Localizador_NCaixa", "Pedido_Expedicao", lista(1).Pedido_Expedicao, "Localizador", "L2")

        Servidor.Limpar()
        numeros()
        ' When the first line call fails, nothing further is sent, and the recorded calls stop at
        ' that line.
        FalharChamada("Inserir_Pedido_Expedicao_Localizador_NCaixa", 1, Sub() Dal.Inserir(lista))
        Assert.Equal({"Inserir_Morada", "Inserir_Pedido_Expedicao", "Inserir_Pedido_Expedicao_Localizador_NCaixa"}, Procedimentos())
    End Sub

    <Fact>
    Public Sub Alterar_E_Eliminar()
        Dim p = Pedido("R1", 12.5D)
        p.Pedido_Expedicao = G1 : p.Morada.Morada = G3 : p.CobrancaDinheiro = True
        Dal.Alterar(p)
        ' Alterar updates the address and the order, then sends the localizer lines through the
        ' insert procedure again.
        Assert.Equal({"Alterar_Morada", "Alterar_Pedido_Expedicao", "Inserir_Pedido_Expedicao_Localizador_NCaixa", "Inserir_Pedido_Expedicao_Localizador_NCaixa"}, Procedimentos())
        Recebeu("Alterar_Morada", "Morada", G3)
        Recebeu("Alterar_Pedido_Expedicao", "Pedido_Expedicao", G1, "Morada", G3, "ValorCobranca", 12.5D, "CobrancaDinheiro", True, "Observacoes", Nothing)
        p.ValorCobranca = Nothing
        Dal.Alterar(p)
        ' A cleared ValorCobranca is sent as Nothing.
        Recebeu("Alterar_Pedido_Expedicao", "ValorCobranca", Nothing)

        Dal.Eliminar(G2)
        Recebeu("Eliminar_Pedido_Expedicao", "Pedido_Expedicao", G2)
    End Sub

    <Fact>
    Public Sub Lista_E_FichaPorGuid()
        Responder("ver_Pedidos_Expedicao", Pedidos())
        Dim lista = Dal.Lista()
        Assert.Equal({41L, 42L}, lista.Select(Function(x) x.Numero))
        Assert.Equal(12.5D, lista(0).ValorCobranca)
        ' A null collection amount stays Nothing.
        Assert.Null(lista(1).ValorCobranca)

        Responder("ver_Pedido_Expedicao", Pedidos())
        Dim ficha = Dal.Ficha(G2)
        Recebeu("ver_Pedido_Expedicao", "Pedido_Expedicao", G2)
        Assert.Equal("R2", ficha.Referencia)
        ' On the Guid path Morada stays Nothing even though the row has Moradas_ columns.
        Assert.Null(ficha.Morada)
        Assert.Null(Dal.Ficha(G3))
    End Sub

    <Fact>
    Public Sub FichaPorNumero_MoradaClienteELocalizadoresComCaixas()
        Responder("ver_Pedido_Expedicao_Numero", Pedidos(),
                  Tabela("Localizador:String,NCaixas:Int32,PedidoCliente:String", {"L1", 2, ""}, {"L2", 1, "P1"}),
                  Tabela("Caixa:Guid,Localizador:String,PedidoCliente:String", {G1, "L1", ""}, {G2, "L1", "P1"}, {G3, "l2", "P1"}))
        ' Three results are read: the order header, its lines and its boxes. Boxes join to a line
        ' by localizer alone, compared with case. Both L1 boxes go to the first line despite P1 on
        ' one of them, and "l2" does not match "L2", so the second line stays empty.
        Dim p = Dal.Ficha(42L)
        Recebeu("ver_Pedido_Expedicao_Numero", "Numero", 42L)
        Assert.Equal(G2, p.Pedido_Expedicao)
        Assert.Equal(G3, p.Morada.Morada)
        Assert.Equal("C2", p.Cliente.Username)
        Assert.Equal({2, 1}, p.LocalizadorNCaixas.Select(Function(x) x.NCaixas))
        Assert.Equal({G1, G2}, p.LocalizadorNCaixas(0).Caixas.Select(Function(x) x.Caixa))
        Assert.Empty(p.LocalizadorNCaixas(1).Caixas)
    End Sub

    ''' <summary>
    ''' The results for the list methods: orders, their localizer lines and their boxes, each keyed
    ''' by Pedido_Expedicao.
    ''' </summary>
    Private Shared Function Estado() As DataTable()
        Return {Pedidos(),
                Tabela("Pedido_Expedicao:Guid,Localizador:String,NCaixas:Int32,PedidoCliente:String", {G1, "AB12", 2, ""}, {G2, "X9", 1, "P1"}),
                Tabela("Pedido_Expedicao:Guid,Caixa:Guid,Localizador:String,PedidoCliente:String", {G1, G1, "ab12", ""}, {G1, G2, "ab12", "P9"}, {G2, G3, "x9", "p1"})}
    End Function

    <Fact>
    Public Sub ListaPorEstadoEDia_TresFlags_CaixasPorLocalizadorEPedidoCliente()
        ' Registado becomes PorValidar True with the other two flags False, and an empty client
        ' goes as Nothing. Boxes join by order, localizer and PedidoCliente without regard to
        ' case. The "P9" box is left out, while "x9"/"p1" matches "X9"/"P1".
        Responder("verPedidosExpedicao", Estado())
        Dim lista = Dal.Lista(enumPedidoExpedicaoEstado.Registado, #2026-03-04#, "")
        Recebeu("verPedidosExpedicao", "SemExpedicao", False, "PorValidar", True, "Expedidas", False, "Data", #2026-03-04#, "Cliente", Nothing)
        Assert.Equal(2, lista.Count)
        Assert.Equal("Dest R1", lista(0).Morada.Nome)
        Assert.Equal("C2", lista(1).Cliente.Username)
        Assert.Equal(2, lista(0).LocalizadorNCaixas.Single().NCaixas)
        Assert.Equal(G1, lista(0).LocalizadorNCaixas.Single().Caixas.Single().Caixa)
        Assert.Equal(G3, lista(1).LocalizadorNCaixas.Single().Caixas.Single().Caixa)
    End Sub

    <Fact>
    Public Sub ListaPorEstadoEDatas()
        Responder("verPedidosExpedicaoDatas", Estado())
        ' Expedida sets only Expedidas, and SemExpedicao sets only its own flag. A date range
        ' replaces the single day.
        Dim lista = Dal.Lista(enumPedidoExpedicaoEstado.Expedida, #2026-03-01#, #2026-03-31#, "C1")
        Recebeu("verPedidosExpedicaoDatas", "SemExpedicao", False, "PorValidar", False, "Expedidas", True, "DataInicio", #2026-03-01#, "Datafim", #2026-03-31#, "Cliente", "C1")
        Assert.Equal(41L, lista(0).Numero)
        Assert.Equal(G1, lista(0).LocalizadorNCaixas.Single().Caixas.Single().Caixa)
        Dal.Lista(enumPedidoExpedicaoEstado.SemExpedicao, #2026-03-01#, #2026-03-31#, Nothing)
        Recebeu("verPedidosExpedicaoDatas", "SemExpedicao", True, "PorValidar", False, "Expedidas", False)
    End Sub

    <Fact>
    Public Sub Report_E_Historico()
        Responder("PedidoExpedicaoReport", Tabela("Pedido_Expedicao:Guid,Numero:Int64", {G1, 41L}), Tabela("Caixa:Guid", {G2}))
        ' Report returns both result tables in one DataSet.
        Dim ds = Dal.Report(G1)
        Assert.Equal(2, ds.Tables.Count)
        Assert.Equal(41L, ds.Tables(0).Rows(0)("Numero"))

        Responder("PedidosExpedicaoClienteHistorico", Tabela("Pedido_Expedicao:Guid", {G1}, {G2}, {G3}),
                  Tabela("Pedido_Expedicao:Guid,Caixa:Guid,BarCode:String", {G1, G1, "B1"}, {G2, G2, "B2"}, {G2, G3, "B3"}))
        ' Services go as one XML parameter and an empty company as Nothing. Boxes are grouped
        ' under their order: the second order gets two, the third none.
        Dim h = Dal.Historico("C1", #2026-01-01#, #2026-01-31#, "", New List(Of String) From {"24H", "48H"})
        Recebeu("PedidosExpedicaoClienteHistorico", "Cliente", "C1", "Inicio", #2026-01-01#, "Fim", #2026-01-31#, "Empresa", Nothing,
                "Servico", "<Servicos><Servico>24H</Servico><Servico>48H</Servico></Servicos>")
        Assert.Equal({G2, G3}, h(1).Caixas.Select(Function(x) x.Caixa))
        Assert.Equal("B1", h(0).Caixas.Single().BarCode)
        Assert.Empty(h(2).Caixas)
        ' A Nothing service list is sent as Nothing.
        Dal.Historico("C1", #2026-01-01#, #2026-01-31#, "E", Nothing)
        Recebeu("PedidosExpedicaoClienteHistorico", "Empresa", "E", "Servico", Nothing)
    End Sub

    <Fact>
    Public Sub RegistarCaixa_LeACaixaRegistada()
        Responder("RegistarPedidoExpedicaoCaixa", Tabela("Caixa:Guid,Barcode:String", {G2, "B1"}))
        Responder("ver_Caixa", Caixas({G1, "C1", "L1", 1, Nothing, Nothing}, {G2, "C1", "L2", 2, Nothing, Nothing}))
        ' The Caixa of the registration row is read back through ver_Caixa. An unknown barcode
        ' gives Nothing and no second call.
        Dim c = Dal.RegistarCaixa(G1, "B1", "CP1")
        Recebeu("RegistarPedidoExpedicaoCaixa", "Pedido_Expedicao", G1, "Barcode", "B1", "Carta_Porte", "CP1")
        Recebeu("ver_Caixa", "Caixa", G2)
        Assert.Equal(2, c.Numero)
        Servidor.Limpar()
        Assert.Null(Dal.RegistarCaixa(G1, "B9", "CP1"))
        Assert.Equal({"RegistarPedidoExpedicaoCaixa"}, Procedimentos())
    End Sub

    <Fact>
    Public Sub RegistarExpedicao_NaTransacaoDoChamador()
        ' The caller's own connection and transaction are passed in, and the call is expected to
        ' be recorded once the transaction is committed.
        Using cn As New SqlConnection(DALConn.StringCnn)
            cn.Open()
            Using tr = cn.BeginTransaction()
                Dal.RegistarExpedicao(G1, G2, cn, tr)
                tr.Commit()
            End Using
        End Using
        Recebeu("RegistarPedidoExpedicaoCartaPorte", "Pedido_Expedicao", G1, "Carta_Porte", G2)
    End Sub

    <Fact>
    Public Sub Finalizar_Contagem_Referencia_NextCode()
        Dal.Finalizar(G1, "op")
        Recebeu("FinalizarPedidosExpedicaoIncompletos", "Pedido_Expedicao", G1, "Operador", "op")

        ' With no result row the count is 0, and once a row is given it is read as 3.
        Assert.Equal(0, Dal.NumeroPedidosSemExpedicao())
        Responder("NumeroPedidosSemExpedicao", Tabela("N:Int32", {3}))
        Assert.Equal(3, Dal.NumeroPedidosSemExpedicao())

        Responder("getPedidoExpedicaoReferencia", Tabela("Numero:Int64,Referencia:String", {41L, "R1"}, {42L, "R2"}))
        ' The Numero of the row with the matching reference is returned, and 0 when none matches.
        Assert.Equal(42L, Dal.getPedidoExpedicaoReferencia("C1", "R2"))
        Recebeu("getPedidoExpedicaoReferencia", "Cliente", "C1", "Referencia", "R2")
        Assert.Equal(0L, Dal.getPedidoExpedicaoReferencia("C1", "R9"))

        Responder("getPedidoExpedicaoNextCod", Tabela("Cod:Int64", {99L}))
        Assert.Equal(99L, Dal.NextCode())
    End Sub

    <Fact>
    Public Sub EnvioDePedidosEEstados()
        Responder("getPedidosExpedicaoNotSend", Tabela("Cliente:String,Pedido_Expedicao:Guid,Carta_Porte:Int32,Serie:String,Barcode:String", {"C1", G1, 7, "A", "B1"}, {"C1", G2, 8, "A", "B2"}, {"C2", G3, 9, "A", "B3"}))
        ' Orders not yet sent are filtered by client: C1 gives two, mapped with waybill, series
        ' and barcode.
        Dim enviados = Dal.getPedidosExpedicaoNotSend("C1")
        Assert.Equal((G2, 8, "A", "B2"), (enviados(1).Pedido_Expedicao, enviados(1).Carta_Porte, enviados(1).Serie, enviados(1).Barcode))
        ' The duplicate G1 appears once in the XML.
        Dal.setPedidosExpedicaoSendData("C1", New List(Of Guid) From {G1, G1, G2})
        Recebeu("setPedidosExpedicaoSendData", "Cliente", "C1", "PedidosExpedicao", $"<PedidosExpedicao><PedidoExpedicao>{G1}</PedidoExpedicao><PedidoExpedicao>{G2}</PedidoExpedicao></PedidosExpedicao>")

        Responder("getEstadosNotSend", Tabela("Cliente:String,ID:Guid,Estado:String,Data:DateTime", {"C1", G1, "ENT", #2026-03-01#}, {"C2", G2, "EXP", #2026-03-02#}))
        ' States are filtered by client, so C2 gives one. setEstadosSendData sends every ID in the
        ' list, including one added locally.
        Dim estados = Dal.getEstadosNotSend("C2")
        Assert.Equal((G2, "EXP", #2026-03-02#), (estados.Single().ID, estados(0).Estado, estados(0).Data))
        estados.Add(New PedidoExpedicaoEstado With {.ID = G3})
        Dal.setEstadosSendData(estados)
        Recebeu("setEstadosSendData", "Estados", $"<Estados><Estado>{G2}</Estado><Estado>{G3}</Estado></Estados>")
    End Sub

    <Fact>
    Public Sub InserirPedidoExpedicaoAutomatico_IdsEErrosDeDoisResultados()
        ' The first result gives the created order ids as strings, read into Guids. The second
        ' gives errors by reference. The order itself is sent as XML in umPedido.
        Responder("InserirPedidoExpedicaoAutomatico", Tabela("Pedido_Expedicao:String", {G1.ToString()}, {G2.ToString()}), Tabela("Referencia:String,Erro:String", {"R1", "sem morada"}))
        Dim r = Dal.InserirPedidoExpedicaoAutomatico(New PedidoExpedicaoAutomatico With {.Cliente = "C1", .Referencia = "R1",
            .LocalizadorNCaixas = New List(Of clsLocalizadorNCaixas) From {New clsLocalizadorNCaixas With {.Localizador = "L1", .NCaixas = 2}}})
        Assert.Equal({G1, G2}, r.Pedidos)
        Assert.Equal(("R1", "sem morada"), (r.Erros.Single().Referencia, r.Erros(0).Erro))
        Dim xml = CStr(Chamada("InserirPedidoExpedicaoAutomatico").Valor("umPedido"))
        Assert.Contains("<Referencia>R1</Referencia>", xml)
        Assert.Contains("<NCaixas>2</NCaixas>", xml)
    End Sub
End Class
