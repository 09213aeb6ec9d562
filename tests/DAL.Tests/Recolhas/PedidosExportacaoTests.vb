Imports Classes
Imports DAL

''' <summary>
''' Checks which stored procedures the PedidosExportacao singleton calls and with which parameters.
''' It also checks how the canned result sets are nested into export requests, their waybills and
''' the waybills' packages.
''' </summary>
Public Class PedidosExportacaoTests
    Inherits TesteServidor

    ''' <summary>
    ''' These Guids are new on every run. B is also waybill A's CTTExpressoUserId, so if that column
    ''' were confused with ID, an assert would fail.
    ''' </summary>
    Private Shared ReadOnly A As Guid = Guid.NewGuid(), B As Guid = Guid.NewGuid()

    ''' <summary>Requests 5 and 6; waybills A (10/X, request 5), B (11/x, request 5) and one of request 9; their packages.</summary>
    Private Shared Function Resposta() As DataTable()
        ' Request 6 has a NULL Modelo and no waybill rows, so it must come back with an empty
        ' waybill list rather than Nothing.
        Dim pedidos = Tabela("PedidoExportacao:Int64,Nome:String,Modelo:String", {5L, "Lote 5", "M1"}, {6L, "Lote 6", Nothing})
        ' Completa adds every other clsCartas_Porte property as an all-NULL column. Waybill B's
        ' NULLs exercise the defaults: Total_Kgs becomes 0, and the date and user become Nothing.
        ' The request-9 row has no request in the first table, so it must not appear anywhere.
        Dim cartas = RecolhasTests.Completa(Tabela("PedidoExportacao:Int64,ID:Guid,Carta_Porte:Int32,Serie:String,Total_Kgs:Decimal,CobrancaDinheiro:Boolean,DataEntregaInicial:DateTime,CTTExpressoUserId:Guid,NomeCliente:String",
            {5L, A, 10, "X", 2.5D, True, #2026-06-01#, B, "Cliente A"}, {5L, B, 11, "x", Nothing, Nothing, Nothing, Nothing, "Cliente B"}, {9L, Guid.NewGuid(), 12, "X", 1D, Nothing, Nothing, Nothing, "C"}),
            GetType(clsCartas_Porte))
        ' Packages join waybills on Carta_Porte and Serie, ignoring case. (10,"x") and (10,"X")
        ' both go to waybill A (10,"X"), (11,"X") goes to waybill B (11,"x"), and (11,"Y") matches
        ' nothing.
        Dim pacotes = RecolhasTests.Completa(Tabela("Carta_Porte:Int32,Serie:String,Id_Pacote:Int16,Peso:Decimal,Carta_Porte_Ext:String",
            {10, "x", 1S, 1.5D, "E1"}, {10, "X", 2S, 1D, Nothing}, {11, "Y", 1S, 9D, Nothing}, {11, "X", 3S, 4D, "E3"}), GetType(clsCP_Pacotes))
        Return {pedidos, cartas, pacotes}
    End Function

    <Fact>
    Public Sub Inserir_CartasEmXml_InserirPedidosSerializado()
        Dim pedido As New PedidoExportacao With {.PedidoExportacao = 5, .Modelo = "M1", .Nome = "", .Operador = "op", .CartasPorte = New List(Of clsCartas_Porte) From {
            New clsCartas_Porte With {.Serie = "A", .Carta_Porte = 1}, New clsCartas_Porte With {.Serie = "B", .Carta_Porte = 2}}}
        ' Inserir sends the waybills as one XML string of SERIE/NUMERO pairs in list order, with
        ' uppercase element names. The empty Nome arrives as Nothing.
        PedidosExportacao.GetInstance().Inserir(pedido)
        Recebeu("InserirPedidoExportacao", "Modelo", "M1", "Nome", Nothing, "Operador", "op", "CartasPorte",
                "<CARTASPORTE><CARTAPORTE><SERIE>A</SERIE><NUMERO>1</NUMERO></CARTAPORTE><CARTAPORTE><SERIE>B</SERIE><NUMERO>2</NUMERO></CARTAPORTE></CARTASPORTE>")

        ' InserirPedidos serializes the whole request instead, so its element names keep the
        ' property casing.
        PedidosExportacao.GetInstance().InserirPedidos(pedido)
        Dim xml = CStr(Chamada("InserirPedidosExportacao").Valor("Pedido"))
        Assert.Contains("<PedidoExportacao>5</PedidoExportacao>", xml)
        Assert.Contains("<Serie>B</Serie>", xml)
    End Sub

    <Fact>
    Public Sub PorExportar_PedidosCartasEPacotes()
        Responder("getPedidosExportacaoPorExportar", Resposta())
        Dim lista = PedidosExportacao.GetInstance().getPedidosExportacaoPorExportar(True)
        Recebeu("getPedidosExportacaoPorExportar", "emErro", True)
        Assert.Equal({5L, 6L}, lista.Select(Function(p) p.PedidoExportacao))
        Assert.Equal("Lote 5", lista(0).Nome)
        Assert.Empty(lista(1).CartasPorte)
        Dim cartas = lista(0).CartasPorte
        Assert.Equal({A.ToString(), B.ToString()}, cartas.Select(Function(c) c.ID))
        Assert.Equal({10, 11}, cartas.Select(Function(c) c.Carta_Porte))
        Assert.Equal(2.5D, cartas(0).Total_Kgs)
        Assert.Equal(0D, cartas(1).Total_Kgs)
        Assert.True(cartas(0).CobrancaDinheiro)
        Assert.Equal(Of Date?)(#2026-06-01#, cartas(0).DataEntregaInicial)
        Assert.Null(cartas(1).DataEntregaInicial)
        Assert.Equal(Of Guid?)(B, cartas(0).CTTExpressoUserId)
        Assert.Null(cartas(1).CTTExpressoUserId)
        Assert.Equal("Cliente B", cartas(1).NomeCliente)
        Assert.Equal({1S, 2S}, cartas(0).Pacotes.Select(Function(p) p.Id_Pacote))
        Assert.Equal("E1", cartas(0).Pacotes(0).Carta_Porte_Ext)
        Assert.Equal(4D, Assert.Single(cartas(1).Pacotes).Peso)

        ' Called with no argument, the method sends emErro as False.
        PedidosExportacao.GetInstance().getPedidosExportacaoPorExportar()
        Recebeu("getPedidosExportacaoPorExportar", "emErro", False)
        ' Without the third (packages) result set, the method returns an empty list even though
        ' requests exist.
        Responder("getPedidosExportacaoPorExportar", Resposta().Take(2).ToArray())
        Assert.Empty(PedidosExportacao.GetInstance().getPedidosExportacaoPorExportar())
    End Sub

    <Fact>
    Public Sub Historico_CartasSemPacotes()
        Responder("getPedidosExportacaoHistorico", Resposta())
        Dim lista = PedidosExportacao.GetInstance().getPedidosExportacaoHistorico(#2026-06-02#)
        Recebeu("getPedidosExportacaoHistorico", "Dia", #2026-06-02#)
        Assert.Equal(2, lista.Count)
        Dim cartas = lista(0).CartasPorte
        Assert.Equal({10, 11}, cartas.Select(Function(c) c.Carta_Porte))
        Assert.Equal(2.5D, cartas(0).Total_Kgs)
        Assert.Equal("Cliente A", cartas(0).NomeCliente)
        ' The history ignores the packages table that Resposta supplies, so every waybill's
        ' Pacotes stays empty.
        Assert.All(cartas, Sub(c) Assert.Empty(c.Pacotes))
        Assert.Empty(lista(1).CartasPorte)
    End Sub

    <Fact>
    Public Sub Envio_Erros_Separar_ExportacaoAutomatica()
        ' The procedure parameter names differ from the method arguments. Separar sends its number
        ' as Pedido, and the error text travels together with the request number.
        PedidosExportacao.GetInstance().RegistarEnvio(5L)
        Recebeu("RegistarPedidoExportacaoEnvio", "PedidoExportacao", 5L)
        PedidosExportacao.GetInstance().registarPedidosExportacaoErros(New PedidoExportacao With {.PedidoExportacao = 6, .ErrosExportacao = "sem peso"})
        Recebeu("setPedidosExportacaoErros", "PedidoExportacao", 6L, "ErrosExportacao", "sem peso")
        PedidosExportacao.GetInstance().Separar(7L)
        Recebeu("SepararPedidoExportacao", "Pedido", 7L)
        PedidosExportacao.GetInstance().ExportacaoAutomatica("EMP")
        Recebeu("ExportacaoAutomatica", "Empresa", "EMP")
    End Sub
End Class
