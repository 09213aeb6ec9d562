Imports Classes
Imports DAL

''' <summary>
''' Checks which procedures the Recolhas singleton calls, with what parameters and in what order. It
''' also checks how the canned rows are mapped into pickups with their two addresses, volumes and
''' states.
''' </summary>
Public Class RecolhasTests
    Inherits TesteServidor

    ''' <summary>
    ''' These are new pickup Guids on every run. A is also preset on the pickup given to Inserir, to
    ''' show that a new ID replaces it.
    ''' </summary>
    Private Shared ReadOnly A As Guid = Guid.NewGuid(), B As Guid = Guid.NewGuid()

    ''' <summary>Pickups A and B, each row carrying its own delivery and pickup address by prefix.</summary>
    Private Shared Function Linhas() As DataTable
        ' Columns prefixed MoradaEntrega_ and MoradaRecolha_ land in the two nested address
        ' objects. Row B's NULL NCaixasMarcadas must become Nothing, and the Numero column lets
        ' Ficha find a row by number.
        Return Tabela("ID:Guid,Recolha:String,NCaixasMarcadas:Int32,MoradaEntrega_Nome:String,MoradaRecolha_Cidade:String,Numero:String",
                      {A, "R-1", 3, "Ana", "Porto", "N1"}, {B, "R-2", Nothing, "Rui", "Braga", "N2"})
    End Function

    Private Shared Function Volumes() As DataTable
        ' The volume rows are not in pickup order: two belong to B and one to A. Grouping must
        ' therefore go by the Recolha Guid rather than by row position.
        Return Tabela("Recolha:Guid,TipoVolume:String", {B, "CX"}, {B, "PL"}, {A, "CX"})
    End Function

    ''' <summary>Each pickup gets the addresses of its own row.</summary>
    Private Shared Sub Moradas(lista As List(Of Recolha))
        Assert.Equal({"R-1", "R-2"}, lista.Select(Function(r) r.Recolha))
        Assert.Equal({"Ana", "Rui"}, lista.Select(Function(r) r.MoradaEntrega.Nome))
        Assert.Equal({"Porto", "Braga"}, lista.Select(Function(r) r.MoradaRecolha.Cidade))
        Assert.Equal(Of Integer?)(3, lista(0).NCaixasMarcadas)
        Assert.Null(lista(1).NCaixasMarcadas)
    End Sub

    <Fact>
    Public Sub Inserir_Alterar_InserirRE_Eliminar()
        ' Both save procedures answer with the generated pickup number, which the methods copy
        ' into Recolha.
        Responder("GravarRecolha", Tabela("Recolha:String", {"R-7"}))
        Responder("GravarRecolhaRE", Tabela("Recolha:String", {"RE-8"}))
        Dim r As New Recolha With {.Operador = "op", .ID = A}
        Recolhas.GetInstance().Inserir(r)
        ' Inserir replaces the preset ID A with a new Guid and writes that same Guid into the XML
        ' it sends with Novo true.
        Dim id = r.ID
        Assert.NotEqual(A, id)
        Assert.Equal("R-7", r.Recolha)
        Dim xml = CStr(Chamada("GravarRecolha").Valor("umaRecolha"))
        Assert.Contains("<Novo>true</Novo>", xml)
        Assert.Contains($"<ID>{id}</ID>", xml)

        ' Recolha is cleared so that the next asserts show two things: Alterar keeps the ID, and
        ' it takes the number from the GravarRecolha response again.
        r.Recolha = Nothing
        Recolhas.GetInstance().Alterar(r)
        Assert.Equal(id, r.ID)
        Assert.Equal("R-7", r.Recolha)
        Assert.Contains("<Novo>false</Novo>", CStr(Chamada("GravarRecolha").Valor("umaRecolha")))

        ' InserirRE goes through its own procedure and, like Inserir, issues a new Guid.
        Recolhas.GetInstance().InserirRE(r)
        Assert.Equal("RE-8", r.Recolha)
        Assert.NotEqual(id, r.ID)
        Assert.Contains($"<ID>{r.ID}</ID>", CStr(Chamada("GravarRecolhaRE").Valor("umaRecolha")))

        Recolhas.GetInstance().Eliminar(id)
        Recebeu("EliminarRecolha", "ID", id)
        ' The whole sequence of calls is compared, so no other procedure may be called.
        Assert.Equal({"GravarRecolha", "GravarRecolha", "GravarRecolhaRE", "EliminarRecolha"}, Procedimentos())
    End Sub

    <Fact>
    Public Sub AlterarPedidoExpedicao_MoradaPedidoECadaLinhaNumaTransacao()
        ' Referencia is empty, and only the second locator has a PedidoCliente, to show how each
        ' kind of empty value is sent.
        Dim pedido As New clsPedido_Expedicao With {.Pedido_Expedicao = A, .Cliente = New clsUtilizadores With {.Username = "CLI"},
            .Morada = New clsMorada With {.Morada = B, .Nome = "Casa"}, .Referencia = "", .Cliente_Final = "Final",
            .LocalizadorNCaixas = New List(Of Classes.Logistica.clsLocalizadorNCaixas) From {
                New Classes.Logistica.clsLocalizadorNCaixas With {.Localizador = "L1", .NCaixas = 3},
                New Classes.Logistica.clsLocalizadorNCaixas With {.Localizador = "L2", .NCaixas = 1, .PedidoCliente = "PC"}}}
        Recolhas.GetInstance().Alterar(pedido)
        ' The address is saved first, then the order, then one insert per locator in list order.
        Assert.Equal({"Alterar_Morada", "Alterar_Pedido_Expedicao", "Inserir_Pedido_Expedicao_Localizador_NCaixa", "Inserir_Pedido_Expedicao_Localizador_NCaixa"}, Procedimentos())
        Recebeu("Alterar_Morada", "Morada", B, "Nome", "Casa")
        ' The empty Referencia is sent as Nothing.
        Recebeu("Alterar_Pedido_Expedicao", "Pedido_Expedicao", A, "Cliente", "CLI", "Cliente_Final", "Final", "Morada", B, "Referencia", Nothing)
        ' Chamadas(2) is the first locator insert. Its unset PedidoCliente is sent as an empty
        ' string, unlike Referencia.
        Assert.Equal(Of Object)("", Servidor.Chamadas(2).Valor("PedidoCliente"))
        ' Recebeu checks the latest call to the procedure, which here is the L2 locator.
        Recebeu("Inserir_Pedido_Expedicao_Localizador_NCaixa", "Pedido_Expedicao", A, "Cliente", "CLI", "Localizador", "L2", "NCaixas", 1, "PedidoCliente", "PC")
    End Sub

    <Fact>
    Public Sub Ficha_PorGuidEPorNumero()
        ' States 0 and 3 must read back as Pendente and Anulada.
        Dim estados = Tabela("Estado:Int32,Operador:String", {0, "op"}, {3, "op"})
        ' verRecolha answers with pickups, volumes and states. Ficha picks the row whose ID
        ' matches, but keeps every volume row, including A's.
        Responder("verRecolha", Linhas(), Volumes(), estados)
        Dim r = Recolhas.GetInstance().Ficha(B)
        Recebeu("verRecolha", "ID", B)
        Assert.Equal("R-2", r.Recolha)
        Assert.Equal("Rui", r.MoradaEntrega.Nome)
        Assert.Equal("Braga", r.MoradaRecolha.Cidade)
        Assert.Equal({"CX", "PL", "CX"}, r.Volumes.Select(Function(v) v.TipoVolume))
        Assert.Equal({RecolhaEstados.Pendente, RecolhaEstados.Anulada}, r.Estados.Select(Function(e) e.Estado))
        ' An ID with no matching row gives Nothing.
        Assert.Null(Recolhas.GetInstance().Ficha(Guid.NewGuid()))

        ' The lookup by number gets its own copy of the states table.
        Responder("verRecolhaNumero", Linhas(), Volumes(), estados.Copy())
        ' Ficha(String) selects by Numero, which here finds pickup A.
        r = Recolhas.GetInstance().Ficha("N1")
        Assert.Equal(A, r.ID)
        Assert.Equal(Of Integer?)(3, r.NCaixasMarcadas)
        Assert.Equal("Ana", r.MoradaEntrega.Nome)
        Assert.Equal(RecolhaEstados.Anulada, r.Estados(1).Estado)
        Assert.Equal("PL", r.Volumes(1).TipoVolume)
        Assert.Null(Recolhas.GetInstance().Ficha("N9"))
    End Sub

    <Fact>
    Public Sub Lista_PorFilialTipoEmpresa_ComDatas()
        ' Without a company, Empresa is sent as Nothing and Atribuidas goes as 1. With no volume
        ' set, Volumes stays Nothing.
        Responder("verRecolhasEstadoEmpresa", Linhas())
        Dim lista = Recolhas.GetInstance().Lista("LIS", RecolhaTipos.Atribuidas)
        Recebeu("verRecolhasEstadoEmpresa", "Filial", "LIS", "Tipo", 1, "Empresa", Nothing)
        Moradas(lista)
        Assert.Null(lista(0).Volumes)
        ' Pendentes goes as 0, and a given company is passed through unchanged.
        Recolhas.GetInstance().Lista("LIS", RecolhaTipos.Pendentes, "EMP")
        Recebeu("verRecolhasEstadoEmpresa", "Tipo", 0, "Empresa", "EMP")

        Responder("verRecolhasEstadoEmpresaData", Linhas())
        ' Adding dates switches to the ...Data procedure. The empty company is still sent as
        ' Nothing, and Efetuadas goes as 2.
        lista = Recolhas.GetInstance().Lista("OPO", RecolhaTipos.Efetuadas, "", #2026-01-02#, #2026-01-31#)
        Recebeu("verRecolhasEstadoEmpresaData", "Filial", "OPO", "Tipo", 2, "Empresa", Nothing, "DataInicio", #2026-01-02#, "DataFim", #2026-01-31#)
        Moradas(lista)
    End Sub

    <Fact>
    Public Sub Lista_PorDia_JuntaOsVolumes_PorCliente()
        ' The per-day overload takes a Date where the other overload takes a company, and it fills
        ' Volumes from the second result set.
        Responder("verRecolhasDia", Linhas(), Volumes())
        Dim lista = Recolhas.GetInstance().Lista("LIS", RecolhaTipos.Pendentes, #2026-03-04#)
        Recebeu("verRecolhasDia", "Filial", "LIS", "Tipo", 0, "Dia", #2026-03-04#)
        Moradas(lista)
        Assert.Single(lista(0).Volumes)
        Assert.Equal(2, lista(1).Volumes.Count)
        ' Both of pickup B's volumes land on B, even though they are listed before A's.
        Assert.All(lista(1).Volumes, Sub(v) Assert.Equal(B, v.Recolha))

        Responder("verRecolhasCliente", Linhas())
        ' The client overload takes a client and a date range, and it sends no filial or type.
        lista = Recolhas.GetInstance().Lista("CLI", #2026-01-01#, #2026-02-01#)
        Recebeu("verRecolhasCliente", "Cliente", "CLI", "DataInicial", #2026-01-01#, "DataFinal", #2026-02-01#)
        Moradas(lista)
    End Sub

    <Fact>
    Public Sub NumeroRecolhasPendentes_ZeroSemResposta_TiposVolume()
        ' With no canned response, the count is 0 rather than an error.
        Assert.Equal(0, Recolhas.GetInstance().NumeroRecolhasPendentes())
        Responder("NumeroRecolhasPendentes", Tabela("N:Int32", {12}))
        Assert.Equal(12, Recolhas.GetInstance().NumeroRecolhasPendentes())

        ' A NULL Descricao stays Nothing.
        Responder("getTiposVolumeRecolha", Tabela("TipoVolume:String,Descricao:String", {"CX", "Caixa"}, {"PL", Nothing}))
        Dim tipos = Recolhas.GetInstance().getTiposVolume()
        Assert.Equal({("CX", "Caixa"), ("PL", Nothing)}, tipos.Select(Function(t) (t.TipoVolume, t.Descricao)))
    End Sub

    <Fact>
    Public Sub RegistarRecolha_AlterarEstado()
        ' The empty CartaPorteExt and the unset RecolhaExt are both sent as Nothing.
        Recolhas.GetInstance().RegistarRecolha(New Recolha With {.ID = A, .ServicoMarcado = "24H", .CartaPorteExt = "", .Operador = "op", .NCaixasMarcadas = 2})
        Recebeu("RegistarRecolha", "Id", A, "ServicoMarcado", "24H", "CartaPorteExt", Nothing, "RecolhaExt", Nothing, "Operador", "op", "NCaixasMarcadas", 2)
        ' An unset NCaixasMarcadas is sent as Nothing, not as 0.
        Recolhas.GetInstance().RegistarRecolha(New Recolha With {.ID = A})
        Recebeu("RegistarRecolha", "NCaixasMarcadas", Nothing)

        ' The state goes as its number (Anulada is 3), and the reason goes under Motivo.
        Recolhas.GetInstance().AlterarEstado(B, "op", "cliente ausente", RecolhaEstados.Anulada)
        Recebeu("AlterarRecolhaEstado", "Id", B, "Operador", "op", "Estado", 3, "Motivo", "cliente ausente")
    End Sub

    ''' <summary>A table with the given columns and rows, plus a String column (all NULL) for every other property of the type.</summary>
    Friend Shared Function Completa(t As DataTable, tipo As Type) As DataTable
        ' Only properties without a column get a new String column. Existing typed columns stay as
        ' they are, and rows already present hold DBNull in each new column. The same table is
        ' returned, modified in place.
        For Each p In tipo.GetProperties()
            If Not t.Columns.Contains(p.Name) Then t.Columns.Add(p.Name, GetType(String))
        Next
        Return t
    End Function

    <Fact>
    Public Sub RecolhasTransportaPorExportar_NotasEPacotes_RegistarRecolhaExterna()
        ' Row A's NULL Seguro must read as False, and its "P" becomes a Char in Tipo_Destinatario.
        ' Row B's lowercase series exercises the case-insensitive package match.
        Dim notas = Completa(Tabela("ID:Guid,Carta_Porte:Int32,Serie:String,Total_Kgs:Decimal,Seguro:Boolean,Tipo_Destinatario:String",
                                    {A, 10, "A", 2.5D, Nothing, "P"}, {B, 11, "a", Nothing, True, Nothing}), GetType(clsCartas_Porte))
        Dim pacotes = Completa(Tabela("Carta_Porte:Int32,Serie:String,Id_Pacote:Int16,Peso:Decimal",
                                      {10, "a", 1S, 1.5D}, {10, "A", 2S, 1D}, {11, "B", 1S, 9D}, {11, "A", 3S, 4D}), GetType(clsCP_Pacotes))
        ' With the notes but no package set, the method returns an empty list.
        Responder("getRecolhasTransportaPorExportar", notas)
        Assert.Empty(Recolhas.GetInstance().getRecolhasTransportaPorExportar())

        ' Packages join by Carta_Porte and Serie, ignoring case. (10,"a") and (10,"A") go to note
        ' A, (11,"A") goes to note B (11,"a"), and (11,"B") goes nowhere.
        Responder("getRecolhasTransportaPorExportar", notas.Copy(), pacotes)
        Dim lista = Recolhas.GetInstance().getRecolhasTransportaPorExportar()
        Assert.Equal({A.ToString(), B.ToString()}, lista.Select(Function(c) c.ID))
        Assert.Equal(2.5D, lista(0).Total_Kgs)
        Assert.Equal("P"c, lista(0).Tipo_Destinatario)
        Assert.False(lista(0).Seguro)
        Assert.True(lista(1).Seguro)
        Assert.Equal({1S, 2S}, lista(0).Pacotes.Select(Function(p) p.Id_Pacote))
        Assert.Equal(1.5D, lista(0).Pacotes(0).Peso)
        Assert.Equal(3S, Assert.Single(lista(1).Pacotes).Id_Pacote)

        ' The arrival fields that were never set are still sent, as Nothing.
        Recolhas.GetInstance().RegistarRecolhaExterna(New clsCartas_Porte With {.Carta_Porte = 10, .Serie = "A", .N_Recolha = "EXT1", .Data_Recolha = #2026-05-06#})
        Recebeu("Alterar_CP_Recolha_Dados", "Carta_Porte", 10, "Serie", "A", "N_Recolha", "EXT1", "Data_Recolha", #2026-05-06#,
                "N_Carta_Porte_Recolha", Nothing, "Data_Chegada_Recolha", Nothing)
    End Sub

    <Fact>
    Public Sub AtribuirEstafeta_EnviaLidoComoEstafetaLeitura()
        ' Lido is sent under the name EstafetaLeitura.
        Recolhas.GetInstance().AtribuirEstafeta(New AtribuirRecolhaEstafeta With {.Recolha = A, .Estafeta = "E1", .Rota = "R1", .PorDefeito = True, .Lido = False, .Operador = "op"})
        Recebeu("RegistarRecolhaEstafeta", "Recolha", A, "Estafeta", "E1", "Rota", "R1", "PorDefeito", True, "EstafetaLeitura", False, "Operador", "op")
        Recolhas.GetInstance().RegistarRecolhaAlteracaoEstafeta(B, "E2", "op")
        Recebeu("RegistarRecolhaAlteracaoEstafeta", "Recolha", B, "Estafeta", "E2", "Operador", "op")
    End Sub

    <Fact>
    Public Sub Lista_PorEstafetaEPorNumeros_ComMoradasEVolumes()
        Responder("verRecolhasEstafeta", Linhas(), Volumes())
        ' The courier overload takes a courier, a day, a mark-as-read flag and the operator.
        Dim lista = Recolhas.GetInstance().Lista("E1", #2026-04-01#, True, "op")
        Recebeu("verRecolhasEstafeta", "Estafeta", "E1", "Data", #2026-04-01#, "MarcarLido", True, "Operador", "op")
        Moradas(lista)
        ' The volume counts of 1 and 2 show that volumes are grouped per pickup.
        Assert.Equal({1, 2}, lista.Select(Function(r) r.Volumes.Count))
        Assert.Equal("PL", lista(1).Volumes(1).TipoVolume)

        Responder("verRecolhasDados", Linhas(), Volumes())
        ' The numbers go as one XML string list in the Recolhas parameter, with the operator as a
        ' separate parameter.
        lista = Recolhas.GetInstance().Lista(New List(Of String) From {"R-1", "R-2"}, "op")
        Dim xml = CStr(Recebeu("verRecolhasDados", "Operador", "op").Valor("Recolhas"))
        Assert.Contains("<string>R-2</string>", xml)
        Moradas(lista)
        Assert.Equal({1, 2}, lista.Select(Function(r) r.Volumes.Count))
        Assert.Equal("PL", lista(1).Volumes(1).TipoVolume)
    End Sub

    <Fact>
    Public Sub ListaReport_EstafetaRecolhas()
        Responder("verRecolhasEstafetaReport", Linhas())
        ' ListaReport hands back the raw DataTable, so the caller disposes it. Rows stay in
        ' response order.
        Using dt = Recolhas.GetInstance().ListaReport("E1", #2026-04-01#, False, "op")
            Assert.Equal(2, dt.Rows.Count)
            Assert.Equal(A, dt.Rows(0)("ID"))
        End Using
        Recebeu("verRecolhasEstafetaReport", "Estafeta", "E1", "Data", #2026-04-01#, "MarcarLido", False, "Operador", "op")

        Responder("getEstafetaRecolhas", Linhas())
        ' getEstafetaRecolhas does not build addresses: MoradaEntrega stays Nothing even though
        ' the prefixed columns are present.
        Dim lista = Recolhas.GetInstance().getEstafetaRecolhas("E1")
        Recebeu("getEstafetaRecolhas", "Estafeta", "E1")
        Assert.Equal(B, lista(1).ID)
        Assert.Null(lista(1).MoradaEntrega)
    End Sub

    <Fact>
    Public Sub ListasSerializadas_UmaChamadaCada()
        ' Each list method sends its whole list as one XML parameter in a single call.
        Recolhas.GetInstance().MarcarComoLida(New List(Of Guid) From {A, B})
        Assert.Contains($"<guid>{B}</guid>", CStr(Chamada("MarcarRecolhasComoLidas").Valor("Recolhas")))
        ' A default RegistoRecolha is serialized along with the filled one.
        Recolhas.GetInstance().RegistarRecolhas(New List(Of RegistoRecolha) From {New RegistoRecolha, New RegistoRecolha With {.Recolha = A, .NCaixasMarcadas = 2}})
        Assert.Contains($"<Recolha>{A}</Recolha>", CStr(Chamada("RegistarRecolhas").Valor("Recolhas")))
        Recolhas.GetInstance().TransferirRecolhas(New List(Of RecolhaTransferencia) From {New RecolhaTransferencia With {.Recolha = B, .EstafetaDestino = "E2"}})
        Assert.Contains("<EstafetaDestino>E2</EstafetaDestino>", CStr(Chamada("RegistarTransferenciaRecolhas").Valor("Recolhas")))
        Recolhas.GetInstance().RegistarLeitura(New List(Of String) From {"R-9"})
        Assert.Contains("<string>R-9</string>", CStr(Chamada("RegistarRecolhasLeitura").Valor("Recolhas")))
        Assert.Equal({"MarcarRecolhasComoLidas", "RegistarRecolhas", "RegistarTransferenciaRecolhas", "RegistarRecolhasLeitura"}, Procedimentos())
    End Sub
End Class
