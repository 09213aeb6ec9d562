Imports Classes
Imports DAL

' Branches, routes, carrier accounts, reference lists, sales and partners' zones, e-mail.
Public Class CadastrosTests
    Inherits TesteServidor

    ''' <summary>
    ''' Fixed GUID, used only as the address key in the branch and distribution-centre tests.
    ''' </summary>
    Private Shared ReadOnly G1 As New Guid("11111111-1111-1111-1111-111111111111")

    <Fact>
    Public Sub Filiais_Inserir_Alterar_Eliminar_Lista()
        ' The empty Nome is expected to reach the procedure as Nothing, so an empty string becomes
        ' a database null on insert.
        Filiais.GetInstance().Inserir(New Filial With {.Filial = "LX", .Nome = ""})
        Recebeu("InserirFilial", "Filial", "LX", "Nome", Nothing)
        ' A non-empty value passes through unchanged, unlike the empty one above.
        Filiais.GetInstance().Alterar(New Filial With {.Filial = "LX", .Nome = "Lisboa"})
        Recebeu("AlterarFilial", "Filial", "LX", "Nome", "Lisboa")
        Filiais.GetInstance().Eliminar("PO")
        Recebeu("EliminarFilial", "Filial", "PO")

        ' Lista keeps the row order of the canned result.
        Responder("getFiliais", Tabela("Filial:String,Nome:String", {"LX", "Lisboa"}, {"PO", "Porto"}))
        Assert.Equal({"Lisboa", "Porto"}, Filiais.GetInstance().Lista().Select(Function(f) f.Nome))
    End Sub

    <Fact>
    Public Sub Filiais_Ficha_MoradaECentroPorPrefixo()
        ' Ficha builds two nested objects from prefixed columns: Morada* fills f.Morada and
        ' Centro* fills f.Centro. There is no CentroMorada column, so the centre's own Morada
        ' stays Nothing.
        Responder("getFilial", Tabela("Filial:String,Nome:String,MoradaMorada:Guid,MoradaCidade:String,CentroNome:String,CentroCidade:String",
                                      {"LX", "Lisboa", G1, "Lisboa", "Centro Sul", "Setúbal"}))
        Dim f = Filiais.GetInstance().Ficha("LX")
        Assert.Equal("Lisboa", f.Nome)
        Assert.Equal(G1, f.Morada.Morada)
        Assert.Equal("Lisboa", f.Morada.Cidade)
        Assert.Equal({"Centro Sul", "Setúbal"}, {f.Centro.Nome, f.Centro.Cidade})
        Assert.Null(f.Centro.Morada)
        ' A key with no matching row gives Nothing rather than an exception.
        Assert.Null(Filiais.GetInstance().Ficha("PO"))
    End Sub

    <Fact>
    Public Sub Rotas_Gravar_Eliminar_Listas_Ficha()
        ' Gravar sends the whole route as one serialised XML parameter, umaRota. Only the Rota
        ' element is checked here.
        Rotas.GetInstance().Gravar(New Rota With {.Rota = "R1", .Tipo = RotaTipos.Entrega})
        Assert.Contains("<Rota>R1</Rota>", CStr(Chamada("GravarRota").Valor("umaRota")))
        Rotas.GetInstance().Eliminar("R1")
        Recebeu("EliminarRota", "Rota", "R1")

        Responder("getRotasTipo", Tabela("Rota:String", {"R1"}, {"R2"}))
        ' Lista with a type sends the enum's numeric value, so Recolha goes as 2 and Entrega as 1.
        Assert.Equal({"R1", "R2"}, Rotas.GetInstance().Lista(RotaTipos.Recolha).Select(Function(r) r.Rota))
        Recebeu("getRotasTipo", "Tipo", 2)
        Responder("getRotasTipoFilial", Tabela("Rota:String", {"R1"}))
        ' With the two-argument overload, the empty Filial is sent as Nothing.
        Assert.Equal("R1", Assert.Single(Rotas.GetInstance().Lista(RotaTipos.Entrega, "")).Rota)
        Recebeu("getRotasTipoFilial", "Tipo", 1, "Filial", Nothing)
        ' Lista without arguments uses its own procedure and keeps the row order, so index 2 is
        ' R3.
        Responder("getRotas", Tabela("Rota:String", {"R1"}, {"R2"}, {"R3"}))
        Assert.Equal("R3", Rotas.GetInstance().Lista()(2).Rota)
        ' The response holds two routes and Ficha picks the one whose key matches. Its Int32 Tipo
        ' 2 maps back to RotaTipos.Recolha.
        Responder("getRota", Tabela("Rota:String,Tipo:Int32", {"R1", 1}, {"R2", 2}))
        Assert.Equal(RotaTipos.Recolha, Rotas.GetInstance().Ficha("R2").Tipo)
        Assert.Null(Rotas.GetInstance().Ficha("R9"))
    End Sub

    <Fact>
    Public Sub ContasDeTransportadoras()
        Dim contas = Tabela("Conta:String,Nome:String", {"C1", "Um"}, {"C2", "Dois"})
        Responder("getContaCTTExpresso", contas)
        ' Ficha looks the account up by Conta in the returned rows, and an unknown account gives
        ' Nothing.
        Assert.Equal("Dois", CTTExpresso.GetInstance().Ficha("C2").Nome)
        Assert.Null(CTTExpresso.GetInstance().Ficha("C9"))
        ' Each response gets its own copy, so no DataTable instance is handed out twice.
        Responder("getContaGoExpress", contas.Copy())
        Assert.Equal("C1", GoExpress.GetInstance().Ficha("C1").Conta)
        Assert.Null(GoExpress.GetInstance().Ficha("C9"))
        ' GoExpress sends the requested account as the Conta parameter even when nothing matches.
        Recebeu("getContaGoExpress", "Conta", "C9")

        ' Six carrier list procedures are queued with the same two accounts. UPS_Conversoes reads
        ' verUPSConversoes.
        For Each p In {"getContasCTTExpresso", "getContasGoExpress", "getContasTipsa", "getContasEnvialia", "getContasRedur", "verUPSConversoes"}
            Responder(p, contas.Copy())
        Next
        ' Every Lista keeps row order, so index 1 is always account C2, "Dois", across all six
        ' classes.
        Assert.Equal(Enumerable.Repeat("Dois", 6), {CTTExpresso.GetInstance().Lista()(1).Nome, GoExpress.GetInstance().Lista()(1).Nome, Tipsa.GetInstance().Lista()(1).Nome,
                     Envialia.GetInstance().Lista()(1).Nome, Redur.GetInstance().Lista()(1).Nome, UPS_Conversoes.GetInstance().Lista()(1).Nome})
    End Sub

    <Fact>
    Public Sub CTTExpresso_ListaCentros_ComMorada()
        ' Centre rows carry their address in Morada-prefixed columns, and the second centre has a
        ' null address key.
        Responder("getCTTExpressoCentroDistribuicao", Tabela("Centro:String,MoradaMorada:Guid,MoradaCodigoPostal:String",
                                                             {"LX", G1, "1000-001"}, {"PO", Nothing, "4000-001"}))
        Dim centros = CTTExpresso.GetInstance().ListaCentros()
        ' A Morada object is built for every centre even when its key is null. Its CodigoPostal is
        ' still read, and only Morada.Morada is Nothing.
        Assert.Equal(G1, centros(0).Morada.Morada)
        Assert.Equal({"1000-001", "4000-001"}, centros.Select(Function(c) c.Morada.CodigoPostal))
        Assert.Null(centros(1).Morada.Morada)
    End Sub

    <Fact>
    Public Sub ListasDeReferencia()
        Responder("verComerciais", Tabela("Comercial:Guid,Nome:String", {G1, "Rui"}))
        ' Each reference list maps its columns straight onto the object's properties, one item per
        ' row, in order.
        Dim comercial = Assert.Single(Comerciais.GetInstance().Lista())
        Assert.Equal((G1, "Rui"), (comercial.Comercial, comercial.Nome))
        Responder("getContactoFuncoes", Tabela("Funcao:String,Descricao:String", {"G", "Gerente"}, {"C", "Compras"}))
        Assert.Equal({("G", "Gerente"), ("C", "Compras")}, ContactoFuncoes.GetInstance().Lista().Select(Function(f) (f.Funcao, f.Descricao)))
        Responder("getOpcoes", Tabela("Opcao:String", {"A"}, {"B"}, {"C"}))
        Assert.Equal({"A", "B", "C"}, Opcoes.GetInstance().Lista().Select(Function(o) o.Opcao))
        Responder("getMetodosPagamento", Tabela("Metodo:String", {"MB"}, {"Numerario"}))
        Assert.Equal({"MB", "Numerario"}, MetodosPagamento.GetInstance().Lista().Select(Function(m) m.Metodo))

        Responder("getOperadorLogs", Tabela("Data:DateTime,Texto:String", {#2026-07-01#, "login"}))
        ' An empty operator is sent as Nothing, and the two dates pass through unchanged.
        Assert.Equal("login", Assert.Single(Logs.GetInstance().getOperadorLogs("", #2026-07-01#, #2026-07-31#)).Texto)
        Recebeu("getOperadorLogs", "Operador", Nothing, "DataInicio", #2026-07-01#, "DataFim", #2026-07-31#)
    End Sub

    <Fact>
    Public Sub ZonasComerciais()
        ' Zones follow the branch rule: an empty Descricao goes out as Nothing.
        Zonas.GetInstance().Inserir(New Zona With {.Zona = "N", .Descricao = ""})
        Recebeu("InserirZona_Comercial", "Zona", "N", "Descricao", Nothing)
        Zonas.GetInstance().Alterar(New Zona With {.Zona = "N", .Descricao = "Norte"})
        Recebeu("AlterarZona_Comercial", "Zona", "N", "Descricao", "Norte")
        Zonas.GetInstance().Eliminar("S")
        Recebeu("EliminarZona_Comercial", "Zona", "S")

        ' A null Descricao in a row is read back as Nothing, not as an empty string.
        Responder("getZonas_Comerciais", Tabela("Zona:String,Descricao:String", {"N", "Norte"}, {"S", Nothing}))
        Dim lista = Zonas.GetInstance().Lista()
        Assert.Equal({"N", "S"}, lista.Select(Function(z) z.Zona))
        Assert.Null(lista(1).Descricao)
    End Sub

    <Fact>
    Public Sub ZonasDeParceiros_VaziosVaoNulos()
        ' The empty CodigoDelegacao and the unset NomeDelegacao both go out as Nothing.
        dalZonasOntime.GetInstance().Inserir(New ZonasOntime With {.CodigoPostal = "28001", .Pais = "ES", .CodigoDelegacao = "", .ZonaReparto = "Z1"})
        Recebeu("Inserir_Zona_Ontime", "CodigoPostal", "28001", "Pais", "ES", "CodigoDelegacao", Nothing, "NomeDelegacao", Nothing, "ZonaReparto", "Z1")
        dalZonasSV.GetInstance().Inserir(New ZonasSV With {.CodigoPostal = "1000", .CidadeDelegacao = "Lisboa", .CodigoZona = ""})
        ' The unset Pais and the empty CodigoZona go out as Nothing.
        Recebeu("Inserir_Zona_SV", "CodigoPostal", "1000", "Pais", Nothing, "CidadeDelegacao", "Lisboa", "CodigoZona", Nothing)
        ' Recebeu names only four parameters here, while this count pins the full parameter list
        ' at eight.
        Assert.Equal(8, Chamada("Inserir_Zona_SV").Parametros.Count)
    End Sub

    <Fact>
    Public Sub Emails_EnviarSerializado()
        ' Enviar sends the e-mail as serialised XML in umEmail.
        Emails.GetInstance().Enviar(New Email With {.Para = "a@b.pt"})
        Assert.Contains("<Para>a@b.pt</Para>", CStr(Chamada("RegistarEnvioEmail").Valor("umEmail")))
        ' Enviar makes exactly one procedure call.
        Assert.Single(Procedimentos())
    End Sub
End Class
