Imports Classes
Imports DAL

Public Class UtilizadoresTabelasTests
    Inherits TesteServidor

    ''' <summary>
    ''' Builds one flat row in the column order of the first answer table. Names are the codes plus
    ''' " nome", and ServicoZona and ServicoPacote are Long to match their Int64 columns.
    ''' ValorMinimoVolume is Nothing, so it lands as DBNull.
    ''' </summary>
    Private Shared Function Linha(servico As String, tipo As String, zona As String, pacote As String, peso As Decimal, valor As Decimal) As Object()
        Return {"cli1", servico, servico & " nome", tipo, tipo & " nome", zona, zona & " nome", 10L, pacote, pacote & " nome", 20L, 1.5D, Nothing, peso, valor}
    End Function

    <Fact>
    Public Sub getTabelas_E_Inativas_ArvoreDeServicosTiposZonasPacotesPesos()
        ' Both procedures get the same three result sets and are expected to build the same tree,
        ' so one loop runs the same checks on each.
        For Each proc In {"getUtilizadorTabelas", "getUtilizadorTabelasInativas"}
            ' The first set holds one row per service, type, zone, packet and weight. The second
            ' holds extra costs per service, with "24h" written in lower case. The third holds
            ' extra volume types, for 24H only.
            Responder(proc,
                      Tabela("Codigo:String,Servico:String,ServicoNome:String,Tipo:String,TipoNome:String,Zona:String,ZonaNome:String,ServicoZona:Int64," &
                             "Pacote:String,PacoteNome:String,ServicoPacote:Int64,PrecoAdicional:Decimal,ValorMinimoVolume:Decimal,Peso:Decimal,Valor:Decimal",
                             Linha("24H", "T1", "Z1", "P1", 1D, 5D), Linha("24H", "T1", "Z1", "P1", 2D, 7.5D), Linha("24H", "T1", "Z2", "P1", 1D, 9D),
                             Linha("48H", "T2", "Z1", "P2", 1D, 4D)),
                      Tabela("Servico:String,CustoAdicional:String,Valor:Decimal", {"24h", "SEG", 1D}, {"48H", "COD", 2D}),
                      Tabela("Servico:String,TipoVolume:String,Valor:Decimal,Novo:Boolean", {"24H", "PAL", 3D, True}))
            ' Each pass calls the method matching the procedure whose answer was just registered.
            Dim tabelas = If(proc = "getUtilizadorTabelas", dalUtilizadores.GetInstance().getTabelas("cli1"), dalUtilizadores.GetInstance().getTabelasInativas("cli1"))
            Recebeu(proc, "Codigo", "cli1")
            ' The four flat rows are grouped into two services, in the order they first appear.
            Assert.Equal({"24H", "48H"}, tabelas.Select(Function(t) t.Servico))
            Dim t24 = tabelas(0)
            ' All three 24H rows carry T1, so they collapse into one type holding zones Z1 and Z2.
            Dim tipo = Assert.Single(t24.Tipos)
            Assert.Equal(("T1", "T1 nome"), (tipo.Tipo, tipo.Descricao))
            Assert.Equal({"Z1", "Z2"}, tipo.Zonas.Select(Function(z) z.Zona))
            Dim pacote = Assert.Single(tipo.Zonas(0).Pacotes)
            ' ServicoZona comes from the zone level and the other numbers from the packet. The
            ' DBNull ValorMinimoVolume becomes a Nothing nullable Decimal.
            Assert.Equal(Of (String, Long?, Long?, Decimal?, Decimal?))(("P1", 10L, 20L, 1.5D, Nothing), (pacote.Pacote, tipo.Zonas(0).ServicoZona, pacote.ServicoPacote, pacote.PrecoAdicional, pacote.ValorMinimoVolume))
            ' The two Z1/P1 rows become two weights, in row order.
            Assert.Equal({(1D, 5D), (2D, 7.5D)}, pacote.Pesos.Select(Function(p) (p.Peso, p.Valor)))
            Assert.Single(tipo.Zonas(1).Pacotes(0).Pesos)
            ' The extra cost written as "24h" still lands under 24H, so services are expected to
            ' match without regard to case.
            Assert.Equal("SEG", Assert.Single(t24.CustosAdicionais).CustoAdicional)
            Assert.True(Assert.Single(t24.TipoVolumesExtras).Novo)
            ' With no third-set row for 48H, its list is empty rather than Nothing.
            Assert.Empty(tabelas(1).TipoVolumesExtras)
        Next
    End Sub

    <Fact>
    Public Sub TemTabelaPrecos_SoComUm_EliminarTabelas()
        ' True is expected only where the service's row holds Tem 1. The 48H row holds 2 and 72H
        ' has no row, and both give False.
        Responder("VerificarTabelaPrecosCliente", Tabela("Tem:Int32,Cliente:String,Servico:String", {1, "cli1", "24H"}, {2, "cli1", "48H"}))
        Assert.True(dalUtilizadores.GetInstance().TemTabelaPrecos("cli1", "24H"))
        Recebeu("VerificarTabelaPrecosCliente", "Cliente", "cli1", "Servico", "24H")
        Assert.False(dalUtilizadores.GetInstance().TemTabelaPrecos("cli1", "48H"))
        Assert.False(dalUtilizadores.GetInstance().TemTabelaPrecos("cli1", "72H"))

        dalUtilizadores.GetInstance().EliminarTabelas("cli1", "24H", "op1")
        Recebeu("EliminarUtilizadorTabelas", "Cliente", "cli1", "Servico", "24H", "Operador", "op1")
        dalUtilizadores.GetInstance().EliminarTabelasTodas("cli1", "op1")
        Recebeu("EliminarUtilizadorTabelasTodas", "Cliente", "cli1", "Operador", "op1")
    End Sub

    <Fact>
    Public Sub ValorCustoAdicional_PrimeiraLinha_NulosAZero()
        Responder("getValorCustoAdicional", Tabela("Cliente:String,CustoAdicional:String,ValorMaximo:Decimal,ValorMinimo:Decimal,ValorGeral:Decimal,ValorKg:Decimal",
                                                   {"cli1", "SEG", 100D, 2.5D, Nothing, 0.3D}))
        ' Only the first row is read. Its DBNull ValorGeral is expected as 0D, and the property
        ' ValorMinino is read as it is named.
        Dim custo = dalUtilizadores.GetInstance().ValorCustoAdicional("cli1", "24H", "SEG")
        Recebeu("getValorCustoAdicional", "Cliente", "cli1", "Servico", "24H", "CustoAdicional", "SEG")
        Assert.Equal(("SEG", 100D, 2.5D, 0D, 0.3D), (custo.CustoAdicional, custo.ValorMaximo, custo.ValorMinino, custo.ValorGeral, custo.ValorKg))
        ' The answer holds only a cli1 row, so another client is expected to give Nothing.
        Assert.Null(dalUtilizadores.GetInstance().ValorCustoAdicional("cli2", "24H", "SEG"))
    End Sub

    <Fact>
    Public Sub PedirCotacao_PedidoSerializado_ExtrasEVolumesPorServico()
        Responder("PedirCotacao", Tabela("Servico:String,Valor:Decimal", {"24H", 10D}, {"48H", 8D}),
                  Tabela("Servico:String,CustoAdicional:String,Valor:Decimal", {"24H", "SEG", 1D}, {"24H", "COD", 2D}),
                  Tabela("Servico:String,TipoVolume:String,Valor:Decimal", {"48H", "CX", 3D}))
        ' The request is expected to reach the procedure as XML in the Pedido parameter, which
        ' must contain the PaisDestino element.
        Dim cotacao = dalUtilizadores.GetInstance().PedirCotacao(New PedidoCotacao With {.PaisDestino = "ES", .Peso = 2.5D})
        Assert.Contains("<PaisDestino>ES</PaisDestino>", CStr(Chamada("PedirCotacao").Valor("Pedido")))
        ' Extras and volumes are attached to each quote by Servico: 24H gets both extras and no
        ' volume, and 48H gets the single volume.
        Assert.Equal({("24H", 2, 0), ("48H", 0, 1)}, cotacao.Select(Function(c) (c.Servico, c.Extras.Count, c.Volumes.Count)))
        Assert.Equal({8D, 2D, 3D}, {cotacao(1).Valor, cotacao(0).Extras(1).Valor, cotacao(1).Volumes(0).Valor})
        Assert.Equal({"COD", "CX"}, {cotacao(0).Extras(1).CustoAdicional, cotacao(1).Volumes(0).TipoVolume})
    End Sub

    <Fact>
    Public Sub TermosAlertasEInquerito()
        Dim dal = dalUtilizadores.GetInstance()
        ' Each single-row lookup is expected to give the row of the client asked for, and Nothing
        ' for a client absent from the answer.
        Responder("getClienteTermosCondicoesAtivos", Tabela("Cliente:String,Versao:String", {"cli1", "3"}))
        Assert.Equal("3", dal.getTermosAtivos("cli1").Versao)
        Recebeu("getClienteTermosCondicoesAtivos", "Cliente", "cli1")
        Assert.Null(dal.getTermosAtivos("cli2"))
        Responder("getClienteAlertaAtivo", Tabela("Cliente:String,Texto:String", {"cli1", "Aviso"}))
        Assert.Equal("Aviso", dal.getAlertaAtivo("cli1").Texto)
        Assert.Null(dal.getAlertaAtivo("cli2"))
        Responder("getClienteTermosEAlertasAtivos", Tabela("Cliente:String,Versao:String", {"cli1", "3"}, {"cli1", "4"}))
        ' Both rows of cli1 come back, in order.
        Assert.Equal({"3", "4"}, dal.getTermosEAlertaAtivos("cli1").Select(Function(t) t.Versao))
        Responder("ValidarTermosAlertasAtivosClienteAceites", Tabela("Aceites:Boolean,Cliente:String", {True, "cli1"}))
        ' The result is compared as a boxed value, so it must be a Boolean equal to True.
        Assert.Equal(Of Object)(True, dal.ValidarTermosAlertasAtivosClienteAceites("cli1"))

        dal.AceitarTermos("cli1")
        Recebeu("RegistarTermosCondicoesClienteAtuais", "Cliente", "cli1")
        dal.AceitarAlerta("cli1")
        Recebeu("RegistarAlertaAtualCliente", "Cliente", "cli1")
        dal.AceitarTermoEAlerta("cli1", "3", "S")
        Recebeu("RegistarAceitacaoTermoEAlerta", "Cliente", "cli1", "Versao", "3", "Confirmado", "S")
        dal.RegistoResposta("cli1", "Sim")
        Recebeu("RegistarResposta", "Cliente", "cli1", "Resposta", "Sim")

        Responder("GetSeClienteResposta", Tabela("Username:String,Resposta:String", {"cli1", "Sim"}, {"cli2", "Não"}))
        ' Only the rows whose Username is the client given are kept.
        Assert.Equal("Sim", Assert.Single(dal.GetSeClienteResposta("cli1")).Resposta)
    End Sub

    <Fact>
    Public Sub Historicos_E_Logs()
        Dim dal = dalUtilizadores.GetInstance()
        Responder("Ver_CP_Historico_Cliente", Tabela("Cliente:String,Carta_Porte:Int32", {"cli1", 1}, {"cli1", 2}, {"cli2", 3}))
        ' The DataTable is expected to keep just the two cli1 rows out of three.
        Assert.Equal(2, dal.getHistoricoCartasPorte("cli1", #2026-01-01#, #2026-01-31#).Rows.Count)
        ' The date range is passed as Inicio and Fim.
        Recebeu("Ver_CP_Historico_Cliente", "Cliente", "cli1", "Inicio", #2026-01-01#, "Fim", #2026-01-31#)
        ' getHistoricoCartasPorte2 reads the same answer into a typed list, here holding the one
        ' cli2 row.
        Assert.Equal(3, Assert.Single(dal.getHistoricoCartasPorte2("cli2", #2026-01-01#, #2026-01-31#)).Carta_Porte)
        Responder("getClienteRecolhasHistorico", Tabela("Cliente:String,Recolha:Int32", {"cli1", 4}))
        Assert.Equal(Of Object)(4, dal.getHistoricoRecolhas("cli1", #2026-02-01#, #2026-02-28#).Rows(0)("Recolha"))
        Recebeu("getClienteRecolhasHistorico", "Inicio", #2026-02-01#, "Fim", #2026-02-28#)
        Responder("getDocumentoHistoricoTabelas", Tabela("ID:Int32", {42}))
        ' The comparison is on boxed values, so the ID of the answer's row must come back as a
        ' 32-bit integer.
        Assert.Equal(Of Object)(42, dal.getTabelaHistorico())

        ' The document ID must arrive as an Int32, matching the Integer argument.
        dal.InserirLog("cli1", "a@b.pt", "24H", "op1", 42)
        Recebeu("InserirLogTabelas", "Cliente", "cli1", "Emails", "a@b.pt", "Servicos", "24H", "Operador", "op1", "ID_Documento", 42)
        dal.InserirHistoricoTabelasEmail(7, "doc", "op1", "cli1", "a@b.pt", "24H")
        Recebeu("InserirHistoricoTabelasEmail", "ID", 7, "Documento", "doc", "Operador", "op1", "Cliente", "cli1", "Emails", "a@b.pt", "Servicos", "24H")
    End Sub

    <Fact>
    Public Sub AvisoExtendedArea_AcessoNegado_Permissoes_CopiarAgenda()
        Dim dal = dalUtilizadores.GetInstance()
        Responder("getCarregarAvisoExtendAreaUtilizador", Tabela("Codigo_Postal:String,Extra:String", {"", "EAS"}, {"", "Remota"}, {"1000", "Outra"}))
        ' A Nothing postal code is expected to be sent as the empty string. Only the Extra values
        ' of rows with an empty Codigo_Postal come back, in order.
        Assert.Equal({"EAS", "Remota"}, dal.getCarregarAvisoExtendAreaUtilizador(Nothing, "PT", ""))
        Recebeu("getCarregarAvisoExtendAreaUtilizador", "Codigo_Postal", "", "PaisOrigem", "PT", "Localidade", "")

        Responder("verSeAcessoNegadoCE", Tabela("Negado:Boolean,Username:String", {True, "cli1"}))
        ' A client whose row holds True gives True; a client with no row gives False.
        Assert.True(dal.verSeAcessoNegadoCE("cli1"))
        Assert.False(dal.verSeAcessoNegadoCE("cli2"))

        Responder("getPermissoesSistema", Tabela("Permissao:Int32,Nome:String", {3, "Faturas"}, {7, "Tabelas"}))
        ' Permission codes keep the answer's order and stay Int32.
        Assert.Equal({3, 7}, dal.getPermissoesSistema().Select(Function(p) p.Permissao))

        dal.CopiarAgenda("cli1", "cli2")
        Recebeu("Copiar_Agenda_Contactos", "Cliente_Origem", "cli1", "Cliente_Destino", "cli2")
    End Sub
End Class
