Imports Classes
Imports DAL

''' <summary>
''' Checks dalServicos: the procedures and parameters each method uses, and how service rows map to
''' clsServicos, including NULLs. It also checks how multi-set responses are nested into packages,
''' zones, prices and volume types.
''' </summary>
Public Class ServicosTests
    Inherits TesteServidor

    ''' <summary>
    ''' These thirty columns are matched position by position by the value arrays in Servicos.
    ''' </summary>
    Private Const Colunas As String = "Servico:String,Nome:String,Descricao:String,Tipo:String,Conversao:Decimal,Taxa_Combustivel:Decimal,Peso_Max:Decimal," &
        "Largura_MAX:Decimal,Altura_MAX:Decimal,Comprimento_MAX:Decimal,Empresa:String,Empresa_Servico:String,Recolha_Entrega:Boolean,N_Volumes_MAX:Int32," &
        "Volumetria_MAX:Decimal,Peso_Max_CP:Decimal,Volumetria_Max_CP:Decimal,Entrega_Sabado:Boolean,Cobranca:Boolean,ModoFaturacao:Int32,AgendamentoEntrega:Boolean," &
        "Ativo:Boolean,DAC:Boolean,AgendamentoRecolha:Boolean,ForcaMedidas:Boolean,Seguro:Boolean,ServicoTaxa:String,PerimetroMAX:Decimal,PerimetroFormulaCalculo:Int16,Perimetro:Decimal"

    ''' <summary>Services as ver_Servicos and the service procedures give them: 24H filled in, 48H with NULLs; an optional first column given one value.</summary>
    Private Shared Function Servicos(Optional antes As String = "", Optional valorAntes As Object = Nothing) As DataTable
        ' cheio fills every column. Cobranca is True so that each mapper's handling of it can be
        ' seen.
        Dim cheio As Object() = {"24H", "Expresso", "D", "N", 1.5D, 2.25D, 30D, 1D, 1D, 1D, "E1", "S1", True, 3, 0.5D, 10D, 0.1D, True, True, 2, True, True, True, True, True, True, "TX", 300D, 0S, 2.5D}
        ' vazio leaves every column NULL except Servico, ModoFaturacao and
        ' PerimetroFormulaCalculo, to exercise each default.
        Dim vazio As Object() = {"48H", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing,
                                 Nothing, Nothing, 1, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, 0S, Nothing}
        If antes = "" Then Return Tabela(Colunas, cheio, vazio)
        ' antes adds one leading column, and valorAntes becomes the first value of both rows. For
        ' example, Servicos("Total:Int32,", 45) gives 31 columns with Total 45 in each row.
        Return Tabela(antes & Colunas, {valorAntes}.Concat(cheio).ToArray(), {valorAntes}.Concat(vazio).ToArray())
    End Function

    Private Shared Function TiposVolume(ParamArray linhas()() As Object) As DataTable
        ' These are the columns shared by every volume-type result set.
        Return Tabela("Servico:String,TipoVolume:String,TipoVolumeNome:String,TipoVolumeBase:String,Valor:Decimal", linhas)
    End Function

    <Fact>
    Public Sub Inserir_Alterar_GravamOServicoSerializado_Eliminar()
        Dim servico As New clsServicos With {.Servico = "24H", .Nome = "Expresso", .Conversao = 1.5D}
        ' Inserir and Alterar both send the object as XML through gravarServico, and only Novo
        ' tells a new service from an existing one.
        dalServicos.GetInstance().Inserir(servico)
        Dim xml = CStr(Chamada("gravarServico").Valor("umServico"))
        Assert.Contains("<Novo>true</Novo>", xml)
        Assert.Contains("<Servico>24H</Servico>", xml)
        ' The decimal is written with a dot, as 1.5.
        Assert.Contains("<Conversao>1.5</Conversao>", xml)

        dalServicos.GetInstance().Alterar(servico)
        Assert.Contains("<Novo>false</Novo>", CStr(Chamada("gravarServico").Valor("umServico")))

        dalServicos.GetInstance().Eliminar("24H")
        Recebeu("Eliminar_Servico", "Servico", "24H")
        Assert.Equal({"gravarServico", "gravarServico", "Eliminar_Servico"}, Procedimentos())
    End Sub

    <Fact>
    Public Sub Lista_Lista2_MapeiamCadaCampoENulos()
        Responder("ver_Servicos", Servicos())
        Dim lista = dalServicos.GetInstance().Lista()
        Assert.Equal(1.5D, lista(0).Conversao)
        Assert.Equal(3, lista(0).N_Volumes_MAX)
        Assert.Equal(2, lista(0).ModoFaturacao)
        Assert.True(lista(0).Seguro)
        Assert.Equal(300D, lista(0).PerimetroMAX)
        ' Lista leaves Cobranca False even though the column is True; Lista_2 below does read it.
        Assert.False(lista(0).Cobranca)
        ' NULLs become Nothing for nullable fields, False for Ativo and 0 for Perimetro.
        Assert.Null(lista(1).Conversao)
        Assert.Null(lista(1).Nome)
        Assert.False(lista(1).Ativo)
        Assert.Equal(0D, lista(1).Perimetro)

        ' Lista_2 runs on a new instance with no new response, and it returns the same two
        ' services.
        Dim lista2 = New dalServicos().Lista_2()
        Assert.True(lista2(0).Cobranca)
        Assert.Equal(2.25D, lista2(0).Taxa_Combustivel)
        Assert.False(lista2(1).Cobranca)
    End Sub

    <Fact>
    Public Sub ListaEmpresa_Ativos_AtivosCliente_MapeiamPorNome()
        Responder("verServicosEmpresa", Servicos())
        ' Of the two rows, only the 24H one, whose Empresa is E1, comes back.
        Dim servico = Assert.Single(dalServicos.GetInstance().Lista("E1"))
        Recebeu("verServicosEmpresa", "Empresa", "E1")
        Assert.Equal(1.5D, servico.Conversao)
        Assert.Equal(3, servico.N_Volumes_MAX)
        Assert.Equal(2, servico.ModoFaturacao)
        Assert.True(servico.Recolha_Entrega)
        Assert.Equal(2.5D, servico.Perimetro)

        Responder("verServicosAtivos", Servicos())
        Dim ativos = dalServicos.GetInstance().ListaAtivos()
        ' ListaAtivos keeps both rows in order: NULL Peso_Max becomes Nothing and NULL DAC becomes
        ' False.
        Assert.Equal({"24H", "48H"}, ativos.Select(Function(s) s.Servico))
        Assert.Null(ativos(1).Peso_Max)
        Assert.False(ativos(1).DAC)
        Responder("verServicosAtivosCliente", Tabela("Servico:String,Cliente:String,Ativo:Boolean", {"24H", "C1", True}, {"48H", "C2", True}))
        ' Only client C2's row is returned.
        Assert.True(Assert.Single(dalServicos.GetInstance().ListaServicosAtivosCliente("C2")).Ativo)
    End Sub

    <Fact>
    Public Sub ListaPaginada_TotalEONumeroDePaginas()
        Responder("Lista_Jq", Servicos("Total:Int32,", 45))
        ' The paged list goes through the generic Lista_Jq, passing the table and key names, with
        ' page and size as Int16.
        Dim pagina = dalServicos.GetInstance().Lista(2, 20, "Nome", True, "Nome", "Exp", "LIKE")
        Recebeu("Lista_Jq", "Tabela", "Servicos", "Chave", "Servico", "Pagina", 2S, "Tamanho", 20S, "Campo_Ordenacao", "Nome", "Ordem", True,
                "Pesquisa_Campo", "Nome", "Pesquisa_Texto", "Exp", "Pesquisa_Condicao", "LIKE")
        ' records is the Total column, 45. total is the page count rounded up: 45 / 20 = 2.25,
        ' which gives 3.
        Assert.Equal(2, pagina.page)
        Assert.Equal(45, pagina.records)
        Assert.Equal(3, pagina.total)
        ' rows is typed Object, so it is cast to the service list.
        Dim linhas = CType(pagina.rows, List(Of clsServicos))
        Assert.True(linhas(0).Cobranca)
        Assert.Equal(10D, linhas(0).Peso_Max_CP)

        ' After Limpar no rows come back. The page falls back to 1, with 0 records and 0 pages,
        ' even though page 3 was asked for.
        Servidor.Limpar()
        pagina = dalServicos.GetInstance().Lista(3, 20, "Nome", False, "", "", "")
        Recebeu("Lista_Jq", "Ordem", False)
        Assert.Equal({1, 0, 0}, {pagina.page, pagina.records, pagina.total})
    End Sub

    <Fact>
    Public Sub ServicosCliente_EnviaOCliente()
        Responder("ver_Cliente_Servicos_Ativos", Tabela("Cliente:String,Servico:String", {"C1", "24H"}, {"C2", "48H"}, {"C2", "10H"}))
        ' Only client C2's services are returned, in response order.
        Dim lista = dalServicos.GetInstance().getServicosCliente("C2")
        Recebeu("ver_Cliente_Servicos_Ativos", "Cliente", "C2")
        Assert.Equal({"48H", "10H"}, lista.Select(Function(s) s.Servico))
    End Sub

    <Fact>
    Public Sub ListasSimples_Modos_Custos_Etiquetas_EmpresasPrecos_Taxas()
        Responder("getModosFaturacao", Tabela("ModoFaturacao:Int32,Descricao:String", {1, "Peso"}, {2, "Volume"}))
        Assert.Equal({(1, "Peso"), (2, "Volume")}, dalServicos.GetInstance().getModosFaturacao().Select(Function(m) (m.ModoFaturacao, m.Descricao)))
        Responder("getCustosAdicionais", Tabela("CustoAdicional:String,Descricao:String,Valor:Decimal", {"A", "Seguro", 1.5D}, {"B", Nothing, Nothing}, {"C", Nothing, Nothing}))
        Dim custos = dalServicos.GetInstance().getCustosAdicionais()
        ' A NULL Valor becomes 0, and a NULL Descricao stays Nothing.
        Assert.Equal({("A", "Seguro", 1.5D), ("C", Nothing, 0D)}, {custos(0), custos(2)}.Select(Function(c) (c.CustoAdicional, c.Descricao, c.Valor)))
        Responder("getServicosEtiqueta", Tabela("Servico:String,Nome:String", {"24H", "Expresso"}))
        Assert.Equal(("24H", "Expresso"), dalServicos.GetInstance().getServicosEtiqueta().Select(Function(e) (e.Servico, e.Nome)).Single())

        Responder("ver_Servicos_precos_empresa", Tabela("Servico:String,Cliente:String", {"24H", "C1"}, {"24H", "C1"}, {"24H", "C2"}, {"48H", "C1"}))
        ' The response holds two identical 24H/C1 rows, and the result keeps one entry per
        ' matching row, duplicates included.
        Assert.Equal({"24H", "24H"}, dalServicos.GetInstance().ListaEmpresasPrecos("24H", "C1"))
        Recebeu("ver_Servicos_precos_empresa", "Servico", "24H", "Cliente", "C1")

        Responder("getServicosTaxas", Tabela("Servico:String,Nome:String", {"TX", "Taxa"}, {"TY", "Outra"}))
        Dim taxas = dalServicos.GetInstance().getServicosTaxas()
        ' Servico is exposed as Codigo.
        Assert.Equal({"TX", "Taxa", "TY", "Outra"}, {taxas(0).Codigo, taxas(0).Nome, taxas(1).Codigo, taxas(1).Nome})
    End Sub

    <Fact>
    Public Sub ServicosComTiposDeVolume_JuntadosPorServicoIgnorandoMaiusculas()
        ' "24h" matches service 24H ignoring case, while "99H" matches no service and is dropped.
        Dim tipos = TiposVolume({"24h", "CX", "Caixa", "P", 1D}, {"24H", "PL", "Palete", "P", 2D}, {"99H", "EN", "Envelope", "P", 0D})
        Responder("verServicosAtivosETiposDeVolumes", Servicos(), tipos)
        Dim lista = dalServicos.GetInstance().ListaAtivosETiposDeVolumes()
        ' TipoVolume is exposed as Pacote, and TipoVolumeNome as Descricao.
        Assert.Equal({"CX", "PL"}, lista(0).TiposVolumesDisponiveis.Select(Function(t) t.Pacote))
        Assert.Equal("Caixa", lista(0).TiposVolumesDisponiveis(0).Descricao)
        ' A service without volume types gets an empty list.
        Assert.Empty(lista(1).TiposVolumesDisponiveis)

        ' The client variant carries a leading Cliente column and gets an empty types set.
        Responder("verServicosAtivosETiposDeVolumesCliente", Servicos("Cliente:String,", "C1"), TiposVolume())
        lista = dalServicos.GetInstance().ListaAtivosETiposDeVolumesCliente("C1")
        Recebeu("verServicosAtivosETiposDeVolumesCliente", "Cliente", "C1")
        Assert.Equal(2, lista.Count)
        ' Here, with no types at all, the list stays Nothing rather than becoming empty.
        Assert.Null(lista(0).TiposVolumesDisponiveis)

        Responder("getServicosDisponiveisClienteOrigemDestino", Servicos(), TiposVolume({"48H", "CX", "Caixa", "P", 1D}))
        ' An empty postal code and a Nothing postal code are both sent as Nothing.
        lista = dalServicos.GetInstance().ServicosPaisCodigoPostal("PT", "ES", "C1", "", Nothing, "24H")
        Recebeu("getServicosDisponiveisClienteOrigemDestino", "Cliente", "C1", "PaisOrigem", "PT", "CodigoPostalOrigem", Nothing,
                "PaisDestino", "ES", "CodigoPostalDestino", Nothing, "ServicoAtual", "24H")
        ' Types are attached per service: none for 24H and one for 48H.
        Assert.Empty(lista(0).TiposVolumesDisponiveis)
        Assert.Equal("Caixa", Assert.Single(lista(1).TiposVolumesDisponiveis).Descricao)

        Responder("Ver_pais_servico", Tabela("Pais:String,Servico:String", {"PT", "24H"}, {Nothing, "48H"}))
        ' With an empty country, the row whose Pais is NULL is returned. Both the empty country
        ' and the Nothing client are sent as Nothing.
        Assert.Equal(Of Object)("48H", Assert.Single(dalServicos.GetInstance().Servico_Pais("", Nothing).Rows)("Servico"))
        Recebeu("Ver_pais_servico", "Pais", Nothing, "Cliente", Nothing)
        ' With "PT", only the PT row is kept.
        Assert.Equal(Of Object)("24H", Assert.Single(dalServicos.GetInstance().Servico_Pais("PT", "C1").Rows)("Servico"))
        Servidor.Limpar()
        ' With no response at all, Servico_Pais returns Nothing.
        Assert.Null(dalServicos.GetInstance().Servico_Pais("PT", "C1"))
    End Sub

    <Fact>
    Public Sub Ficha_OitoConjuntosLigadosPorChave_PesquisaNome_ClientesZonas()
        ' There are eight result sets in this order: service, packages, weights, zones, countries,
        ' postal codes, additional costs and volume types. Weights attach to packages by
        ' ServicoPacote, and countries and postal codes attach to zones by ServicoZona.
        Responder("ver_Servico", Servicos(),
                  Tabela("ServicoPacote:Int64,Pacote:String", {10L, "CX"}, {11L, "PL"}),
                  Tabela("ServicoPacote:Int64,Peso:Decimal", {10L, 1D}, {10L, 2.5D}, {12L, 9D}),
                  Tabela("ServicoZona:Int64,Zona:String", {20L, "Z1"}, {21L, "Z2"}),
                  Tabela("ServicoZona:Int64,Pais:String,Nome:String", {20L, "PT", "Portugal"}, {20L, "ES", "Espanha"}),
                  Tabela("ServicoZona:Int64,CodigoPostal:String", {21L, "1000"}),
                  Tabela("CustoAdicional:String", {"A"}, {"B"}),
                  TiposVolume({"24H", "CX", "Caixa", "P", 1.5D}))
        Dim ficha = dalServicos.GetInstance().Ficha("24H")
        Recebeu("ver_Servico", "Servico", "24H")
        Assert.Equal("Expresso", ficha.Nome)
        ' ServicoPacote is nullable, hence the Value.
        Assert.Equal((10L, "PL", "Z2"), (ficha.Pacotes(0).ServicoPacote.Value, ficha.Pacotes(1).Pacote, ficha.Zonas(1).Zona))
        ' Package 10 collects its two weights, and the weight for package 12 has no package, so it
        ' is dropped.
        Assert.Equal({1D, 2.5D}, ficha.Pacotes(0).Pesos)
        Assert.Empty(ficha.Pacotes(1).Pesos)
        Assert.Equal({"Portugal", "Espanha"}, ficha.Zonas(0).Paises.Select(Function(p) p.Nome))
        Assert.Empty(ficha.Zonas(0).CodigosPostais)
        Assert.Equal({"1000"}, ficha.Zonas(1).CodigosPostais)
        Assert.Equal({"A", "B"}, ficha.CustosAdicionais.Select(Function(c) c.CustoAdicional))
        Assert.Equal(1.5D, Assert.Single(ficha.TipoVolumesExtras).Valor)
        ' A service missing from the first set gives Nothing.
        Assert.Null(dalServicos.GetInstance().Ficha("10H"))

        Responder("verServicoNome", Tabela("Servico:String,Nome:String", {"24H", "Expresso"}))
        Dim simples = dalServicos.GetInstance().Pesquisa_Nome("24h")
        ' Pesquisa_Nome matches ignoring case and returns the code as typed, "24h", together with
        ' the stored name.
        Assert.Equal({"24h", "Expresso"}, {simples.Codigo, simples.Nome})
        simples = dalServicos.GetInstance().Pesquisa_Nome("48H")
        ' When nothing matches, the method still returns an object, but its Codigo is Nothing.
        Assert.Null(simples.Codigo)

        Responder("getServicoClientesZonas", Tabela("Servico:String,Zona:String,Cliente:String", {"24H", "Z1", "C1"}, {"48H", "Z2", "C2"}))
        Dim zonas = dalServicos.GetInstance().getServicoClientesZonas("48H")
        ' Only the 48H row is returned.
        Assert.Equal("C2", Assert.Single(zonas).Cliente)
    End Sub

    <Fact>
    Public Sub GravarPacoteEZona_DevolvemONovoId_Eliminar()
        Responder("GravarServicoPacotePesos", Tabela("ServicoPacote:Int64", {17L}))
        Dim pacote As New ServicoPacotesPesos With {.Servico = "24H", .Pacote = "CX", .Pesos = New List(Of Decimal) From {1D, 2D}}
        dalServicos.GetInstance().GravarServicoPacotePesos(pacote)
        ' The weights are serialized as decimal elements in the umRegisto XML.
        Dim xml = CStr(Chamada("GravarServicoPacotePesos").Valor("umRegisto"))
        Assert.Contains("<Pacote>CX</Pacote>", xml)
        Assert.Contains("<decimal>2</decimal>", xml)
        ' The new key from the response is written back into the object passed in.
        Assert.Equal(17L, pacote.ServicoPacote)

        Responder("GravarServicoZona", Tabela("ServicoZona:Int64", {21L}))
        Dim zona As New ServicoZona With {.Servico = "24H", .Zona = "Z1", .CodigosPostais = New List(Of String) From {"1000"}}
        dalServicos.GetInstance().GravarServicoZona(zona)
        xml = CStr(Chamada("GravarServicoZona").Valor("umRegisto"))
        Assert.Contains("<Zona>Z1</Zona>", xml)
        Assert.Contains("<string>1000</string>", xml)
        ' Zones work the same way: the new key from the response is copied into ServicoZona.
        Assert.Equal(21L, zona.ServicoZona)

        dalServicos.GetInstance().deleteServicoPacote(17)
        ' The Integer arguments are sent as Int64.
        Recebeu("deleteServicoPacote", "ServicoPacote", 17L)
        dalServicos.GetInstance().deleteServicoZona(21)
        Recebeu("deleteServicoZona", "ServicoZona", 21L)
    End Sub

    <Fact>
    Public Sub TipoVolumeExtra_GravarEnviaCadaCampo_EliminarSoAChave()
        Dim extra As New ServicoTipoVolumeExtra With {.Novo = True, .Servico = "24H", .TipoVolume = "CX", .TipoVolumeBase = "P", .Valor = 1.25D}
        dalServicos.GetInstance().GravarServicoTipoVolumeExtra(extra)
        ' Saving sends all five fields, including Novo.
        Recebeu("GravarServicoTipoVolumesExtras", "Novo", True, "Servico", "24H", "TipoVolume", "CX", "TipoVolumeBase", "P", "Valor", 1.25D)
        dalServicos.GetInstance().EliminarServicoTipoVolumeExtra(extra)
        Dim c = Recebeu("EliminarServicoTipoVolumesExtras", "Servico", "24H", "TipoVolume", "CX")
        ' Deleting sends only the two key fields.
        Assert.Equal(2, c.Parametros.Count)
    End Sub

    <Fact>
    Public Sub PesosECustosAdicionais_ArvoreTipoZonaPacote()
        Const cols As String = "Servico:String,Tipo:String,TipoNome:String,Zona:String,ZonaNome:String,ServicoZona:Int64,Pacote:String,PacoteNome:String," &
                               "ServicoPacote:Int64,PrecoAdicional:Decimal,ValorMinimoVolume:Decimal,Peso:Decimal,Valor:Decimal"
        ' There are five sets: price rows, additional costs, volumetria, fuel tax (empty) and
        ' volume types. The price rows nest by Tipo, then zone, then package, with each row adding
        ' one weight, and the 48H row is left out.
        Responder("getServicoPesosECustosAdicionais",
                  Tabela(cols, {"24H", "N", "Nacional", "Z1", "Zona 1", 20L, "CX", "Caixa", 10L, 0.5D, 1D, 1D, 5D},
                               {"24H", "N", "Nacional", "Z1", "Zona 1", 20L, "CX", "Caixa", 10L, 0.9D, 1D, 2D, 7D},
                               {"24H", "N", "Nacional", "Z2", "Zona 2", 21L, "CX", "Caixa", 11L, Nothing, Nothing, 1D, 6D},
                               {"24H", "I", "Internacional", "Z1", "Zona 1", 22L, "CX", "Caixa", 12L, Nothing, Nothing, 1D, 9D},
                               {"48H", "N", "Nacional", "Z9", "Zona 9", 29L, "CX", "Caixa", 19L, Nothing, Nothing, 1D, 1D}),
                  Tabela("Servico:String,CustoAdicional:String,Valor:Decimal", {"24H", "SEG", 2.5D}, {"24H", "COD", 1D}),
                  Tabela("Valor:Decimal", {0.25D}),
                  Tabela("Valor:Decimal"),
                  TiposVolume({"24H", "CX", "Caixa", "P", 1D}))
        Dim precos = dalServicos.GetInstance().getServicoPesosECustosAdicionais("24H", "C1")
        Recebeu("getServicoPesosECustosAdicionais", "Servico", "24H", "Cliente", "C1")
        Assert.Equal({"Nacional", "Internacional"}, precos.Tipos.Select(Function(t) t.Descricao))
        Dim z1 = precos.Tipos(0).Zonas(0)
        Assert.Equal(20L, z1.ServicoZona)
        ' PrecoAdicional comes from the package's first row (0.5), not from its second row (0.9).
        Assert.Equal(0.5D, z1.Pacotes(0).PrecoAdicional)
        Assert.Equal({5D, 7D}, z1.Pacotes(0).Pesos.Select(Function(p) p.Valor))
        ' Nacional has zones Z1 and Z2, while Internacional has only Z1, under its own ServicoZona
        ' 22.
        Assert.Equal({2, 1}, {precos.Tipos(0).Zonas.Count, precos.Tipos(1).Zonas.Count})
        Assert.Equal(22L, precos.Tipos(1).Zonas(0).ServicoZona)
        Assert.Equal({("SEG", 2.5D), ("COD", 1D)}, precos.CustosAdicionais.Select(Function(c) (c.CustoAdicional, c.Valor)))
        Assert.Equal(0.25D, precos.Volumetria)
        ' An empty fuel-tax set gives Nothing.
        Assert.Null(precos.TaxaCombustivel)
        Assert.Single(precos.TipoVolumesExtras)
    End Sub

    <Fact>
    Public Sub GravarPrecosClienteEntidade_TabelaPrecos_AlterarTodos_Copiar()
        dalServicos.GetInstance().gravarServicoClientePesosECustosAdicionaisPrecos(New ClienteServicoPrecos With {.Cliente = "C1", .Servico = "24H", .Volumetria = 0.2D,
            .CustosAdicionais = New List(Of CustoAdicionalPreco) From {New CustoAdicionalPreco With {.CustoAdicional = "SEG"}}}, "op")
        ' The prices go as XML, with the operator as a separate parameter.
        Dim xml = CStr(Recebeu("gravarServicoClientePesosECustosAdicionaisPrecos", "Operador", "op").Valor("Precos"))
        Assert.Contains("<Cliente>C1</Cliente>", xml)
        Assert.Contains("<Volumetria>0.2</Volumetria>", xml)
        Assert.Contains("<CustoAdicional>SEG</CustoAdicional>", xml)
        Dim entidade = Guid.NewGuid()
        dalServicos.GetInstance().gravarServicoEntidadePesosECustosAdicionaisPrecos(New EntidadeServicoPrecos With {.Entidade = entidade, .Servico = "48H",
            .CustosAdicionais = New List(Of CustoAdicionalPreco) From {New CustoAdicionalPreco With {.Valor = 1.5D}}}, "op2")
        xml = CStr(Recebeu("gravarServicoEntidadePesosECustosAdicionaisPrecos", "Operador", "op2").Valor("Precos"))
        Assert.Contains($"<Entidade>{entidade}</Entidade>", xml)
        Assert.Contains("<Valor>1.5</Valor>", xml)

        Responder("getEmpresaClienteTabelaPrecos", Tabela("Cliente:String,Peso:Decimal", {"C1", 1D}, {"C2", 1D}), Tabela("Zona:String", {"Z1"}))
        ' The first table is filtered to client C1, and the second table is kept whole.
        Dim ds = dalServicos.GetInstance().getEmpresaClienteTabelaPrecos("C1", New List(Of String) From {"24H", "48H"}, "N")
        Assert.Contains("<string>48H</string>", CStr(Recebeu("getEmpresaClienteTabelaPrecos", "Cliente", "C1", "Tipo", "N").Valor("Servicos")))
        Assert.Equal({1, 1}, {ds.Tables.Count - 1, ds.Tables(0).Rows.Count})

        dalServicos.GetInstance().AlterarCustoAdicionalValorTodosClientes("24H", "A", 1.5D, "op", 0.3D)
        Recebeu("AlterarCustoAdicionalValorTodosClientes", "Servico", "24H", "CustoAdicional", "A", "Valor", 1.5D, "Operador", "op", "ValorKg", 0.3D)

        ' CopiarTabelas calls CopiarTabelas2. Its positional flags and percentages map in order to
        ' EliminarTabelas, PercentagemImportacao, PercentagemExportacao, TiposVolumesExtras,
        ' CustosAdicionais, Pesos, PesosAdicionais and Desconto.
        dalServicos.GetInstance().CopiarTabelas("C1", "C2", New List(Of String) From {"24H"}, True, 10D, 5.5D, False, True, True, False, True, "op")
        Dim c = Recebeu("CopiarTabelas2", "ClienteOrigem", "C1", "ClienteDestino", "C2", "EliminarTabelas", True, "PercentagemImportacao", 10D,
                        "PercentagemExportacao", 5.5D, "TiposVolumesExtras", False, "CustosAdicionais", True, "Pesos", True, "PesosAdicionais", False,
                        "Desconto", True, "Operador", "op")
        Assert.Contains("<string>24H</string>", CStr(c.Valor("Servicos")))
    End Sub

    <Fact>
    Public Sub VerPreco_ZeroSemLinha_VerPrecos()
        Responder("ver_Servico_Preco", Tabela("Preco:Decimal,Cliente:String", {12.5D, "C1"}, {Nothing, "C3"}))
        ' Ver_Preco returns the price from the client's row.
        Assert.Equal(12.5D, dalServicos.GetInstance().Ver_Preco("C1", "24H", "PT", "CX", 2.5D, "N"))
        Recebeu("ver_Servico_Preco", "Cliente", "C1", "Servico", "24H", "Pais", "PT", "Pacote", "CX", "Peso", 2.5D, "Tipo", "N")
        ' A client with no row, or a row with a NULL price, gives 0.
        Assert.Equal(0D, dalServicos.GetInstance().Ver_Preco("C2", "24H", "PT", "CX", 2.5D, "N"))
        Assert.Equal(0D, dalServicos.GetInstance().Ver_Preco("C3", "24H", "PT", "CX", 2.5D, "N"))

        Responder("getPaisPrecoCliente", Tabela("Pais:String,Preco:Decimal", {"PT", 5D}, {"ES", 7D}))
        ' ver_Precos returns the rows for the requested country as a DataTable, and the dimensions
        ' are sent under lowercase names.
        Dim precos = dalServicos.GetInstance().ver_Precos("C1", "ES", "CX", 1.5D, 10D, 20D, 30D, 2)
        Recebeu("getPaisPrecoCliente", "Cliente", "C1", "Pacote", "CX", "Pais", "ES", "Peso", 1.5D, "comprimento", 10D, "largura", 20D, "altura", 30D, "Volumes", 2)
        Assert.Equal(Of Object)(7D, Assert.Single(precos.Rows)("Preco"))
    End Sub

    <Fact>
    Public Sub Volumetrias_CodigoPostalIC_ContaUPS_DevolvemOEscalar()
        Dim dal = dalServicos.GetInstance()
        Responder("getVolumetriaServico", Tabela("Codigo:String,Servico:String,Volumetria:Decimal", {"C1", "24H", 200D}, {"C2", "24H", 250D}))
        ' Only client C1's 24H row is returned.
        Assert.Equal(("24H", 200D), dal.getVolumetriaServico("C1", "24H").Select(Function(v) (v.Servico, v.Volumetria)).Single())
        Recebeu("getVolumetriaServico", "Codigo", "C1", "Servico", "24H")

        Responder("getVolumetriaServicoCliente", Tabela("Valor:Decimal,Codigo:String", {167D, "C1"}))
        ' The method returns the Valor of the matching Codigo row as an Object.
        Assert.Equal(Of Object)(167D, dal.getVolumetriaPersonalizadaCliente("C1", "24H"))
        Recebeu("getVolumetriaServicoCliente", "Codigo", "C1", "Servico", "24H")
        ' A code with no row returns Nothing.
        Assert.Null(dal.getVolumetriaPersonalizadaCliente("C9", "24H"))
        Responder("getVolumetriaServicoCliente", Tabela("Valor:Decimal", {180D}))
        ' This method uses the same procedure name, but with carta-porte parameters, and it
        ' returns the first Valor.
        Assert.Equal(Of Object)(180D, dal.getVolumetriaServicoCliente("X1", "CP1"))
        Recebeu("getVolumetriaServicoCliente", "num_carta_porte_ext", "X1", "cartaporte", "CP1")

        Responder("getVolumetriaServico2", Tabela("Valor:Decimal", New Object() {DBNull.Value}))
        ' DBNull is passed through rather than turned into Nothing.
        Assert.Equal(Of Object)(DBNull.Value, dal.getVolumetriaPersonalizadaClienteCP("X1", "CP1"))
        Recebeu("getVolumetriaServico2", "num_carta_porte_ext", "X1", "cartaporte", "CP1")
        Responder("getVolumetriaContasUPS", Tabela("Valor:Int32", {5000}))
        Assert.Equal(Of Object)(5000, dal.VolumetriaContasUPS("24H", "A1"))
        Recebeu("getVolumetriaContasUPS", "Servico", "24H", "Conta", "A1")
        Responder("getCodigoPostalIC", Tabela("IC:Boolean", {True}))
        Assert.Equal(Of Object)(True, dal.CodigoPostalIC("1000", "PT"))
        Recebeu("getCodigoPostalIC", "CodigoPostal", "1000", "Pais", "PT")

        Responder("getUPSContaConversao", Tabela("ContaUPS:String", {"UPS1"}))
        ' The first value of the response is returned as is.
        Assert.Equal(Of Object)("UPS1", dal.getUPSContaConversao("PT", "ES", "24H", "1000", "28001", "CX", "E1", 1D, 3.5D, 2D, "A1"))
        Recebeu("getUPSContaConversao", "PaisOrigem", "PT", "PaisDestino", "ES", "Servico", "24H", "CodigoPostalOrigem", "1000", "CodigoPostalDestino", "28001",
                "TipoPacote", "CX", "Empresa", "E1", "PesoMenor", 1D, "PesoMaior", 3.5D, "PesoReal", 2D, "Conta", "A1")
    End Sub

    <Fact>
    Public Sub AtualizarVolumetriaEPeso_TaxasCombustivel()
        ' The argument order differs between the two methods: value, waybill, weight here, versus
        ' series, waybill, weight in the next.
        dalServicos.GetInstance().UpdateValorVolumetria(3.5D, "CP1", 4D)
        Recebeu("SetVolumetriaServico", "CartaPorte", "CP1", "ValorVolumetria", 3.5D, "Peso", 4D)
        dalServicos.GetInstance().UpdateValorPesoCPPacotes("S1", "CP1", 2.5D)
        Recebeu("setVolumetriaServicoCpPacotes", "CartaPorte", "CP1", "Serie", "S1", "Peso", 2.5D)

        Responder("getTaxaCombustivelServicoGeral", Tabela("Servico:String,Data:DateTime,Valor:Decimal", {"24H", #2026-01-01#, 5D}, {"48H", #2026-01-01#, 6D}))
        ' Only the rows of the requested service are returned.
        Assert.Equal(("24H", #2026-01-01#, 5D), dalServicos.GetInstance().getTaxaCombustivelServico("24H").Select(Function(t) (t.Servico, t.Data, t.Valor)).Single())
        Responder("getTaxaCombustivelServico", Tabela("Codigo:String,Servico:String,Valor:Decimal", {"C1", "24H", 5D}, {"C1", "24H", 6D}, {"C2", "24H", 7D}))
        ' The client variant filters by Codigo and Servico and keeps both C1 rows.
        Assert.Equal({5D, 6D}, dalServicos.GetInstance().getTaxaCombustivelServicoCliente("C1", "24H").Select(Function(t) t.Valor))
        Recebeu("getTaxaCombustivelServico", "Codigo", "C1", "Servico", "24H")
    End Sub
End Class
