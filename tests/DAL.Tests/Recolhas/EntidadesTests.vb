Imports Classes
Imports DAL

Public Class EntidadesTests
    Inherits TesteServidor

    ''' <summary>
    ''' New random keys on each run. The tests only compare them with themselves, never with fixed
    ''' text.
    ''' </summary>
    Private Shared ReadOnly E As Guid = Guid.NewGuid(), M As Guid = Guid.NewGuid(), M2 As Guid = Guid.NewGuid()

    ''' <summary>The twelve result sets of a prospect, its addresses keyed by Entidade E; Codigo "C1".</summary>
    Private Shared Function Ficha() As DataTable()
        ' Another entity's address row is placed in the third result set. f.Morada must still come
        ' from E's Porto row, not the Faro row. The sets are read by position, so their order here
        ' matches the properties asserted in Ficha_PorGuid_DozeResultados.
        Dim outra = Guid.NewGuid()
        ' The fourth set's second row has a null Tipo. It must still appear in f.Moradas.
        Return {Tabela("Entidade:Guid,Codigo:String,Nome:String,NIF:String,Particular:Boolean", {E, "C1", "Loja", "500", True}),
                Tabela("Area:String", {"Retalho"}, {"Textil"}),
                RecolhasTests.Completa(Tabela("Entidade:Guid,Tipo:Int32,Descricao:String,Morada:Guid,Cidade:String", {E, 0, "Sede", M, "Porto"}, {outra, 0, "X", M2, "Faro"}), GetType(clsMorada)),
                Tabela("Entidade:Guid,Tipo:Int32,Descricao:String,Morada:Guid", {E, 0, "Sede", M}, {E, Nothing, "Armazem", M2}),
                Tabela("Reuniao:Guid,DataReuniao:DateTime", {M, #2026-02-03#}),
                Tabela("Anexo:Guid,Nome:String", {M, "tabela.pdf"}),
                Tabela("Servico:String", {"24H"}, {"48H"}),
                Tabela("UPS_Conta:String", {"UPS1"}),
                Tabela("Username:String,Particular:Boolean", {"loja", True}),
                Tabela("ID:Int32,Nome:String", {7, "Ficha antiga"}),
                Tabela("Ficheiro:String", {"a.pdf"}, {"b.pdf"}),
                Tabela("Dia:Int32", {1}, {3})}
    End Function

    <Fact>
    Public Sub Gravar_Eliminar()
        Entidades.GetInstance().Gravar(New Entidade With {.Entidade = E, .Nome = "Loja & Filhos", .Particular = True})
        Dim xml = CStr(Chamada("GravarEntidade").Valor("umaEntidade"))
        ' Gravar serializes the Entidade to XML. The Guid appears in its standard text form, &
        ' becomes &amp;, and True becomes lowercase true.
        Assert.Contains($"<Entidade>{E}</Entidade>", xml)
        Assert.Contains("<Nome>Loja &amp; Filhos</Nome>", xml)
        Assert.Contains("<Particular>true</Particular>", xml)
        Entidades.GetInstance().Eliminar(E, "op")
        ' The operator is sent along with the key.
        Recebeu("eliminarEntidade", "Entidade", E, "Operador", "op")
    End Sub

    <Fact>
    Public Sub Ficha_PorGuid_DozeResultados()
        Responder("getEntidade", Ficha())
        Dim f = Entidades.GetInstance().Ficha(E)
        Recebeu("getEntidade", "Entidade", E)
        Assert.Equal((E, "C1", "Loja"), (f.Entidade, f.Codigo, f.Nome))
        Assert.True(f.Particular)
        Assert.Equal({"Retalho", "Textil"}, f.AreasNegocio)
        ' f.Morada is chosen from the third set by matching E. Its Cidade is read through the
        ' nested clsMorada.
        Assert.Equal(E, f.Morada.Entidade)
        Assert.Equal(M, f.Morada.Morada.Morada)
        Assert.Equal("Porto", f.Morada.Morada.Cidade)
        ' f.Moradas comes from the fourth set in row order and keeps both rows, whatever their
        ' Tipo.
        Assert.Equal({M, M2}, f.Moradas.Select(Function(x) x.Morada.Morada.Value))
        Assert.Equal({"Sede", "Armazem"}, f.Moradas.Select(Function(x) x.Descricao))
        Assert.Equal(#2026-02-03#, Assert.Single(f.Reunioes).DataReuniao)
        Assert.Equal(M, Assert.Single(f.Tabelas).Anexo)
        Assert.Equal({"24H", "48H"}, f.Servicos.Select(Function(x) x.Servico))
        Assert.Equal("UPS1", f.ContasExternas.UPS_Conta)
        Assert.True(Assert.Single(f.Utilizadores).Particular)
        ' FichaDataBase is built from the single row of the tenth set.
        Assert.Equal(7, f.FichaDataBase.ID)
        Assert.Equal({"a.pdf", "b.pdf"}, f.LinksDataBase)
        Assert.Equal({1, 3}, f.DiasRecolha.Select(Function(d) d.Dia))
    End Sub

    <Fact>
    Public Sub Ficha_PorCodigo_NadaSemLinhaOuSemTodosOsResultados()
        Responder("getEntidadeCodigo", Ficha())
        ' Looking up by code reads getEntidadeCodigo and sends the code as Codigo.
        Assert.Equal("500", Entidades.GetInstance().Ficha("C1").NIF)
        Recebeu("getEntidadeCodigo", "Codigo", "C1")
        ' With the same reply, a code that is not in it gives Nothing.
        Assert.Null(Entidades.GetInstance().Ficha("C9"))
        ' A reply with only eleven result sets is expected to give Nothing rather than a partial
        ' record.
        Responder("getEntidadeCodigo", Ficha().Take(11).ToArray())
        Assert.Null(Entidades.GetInstance().Ficha("C1"))
    End Sub

    <Fact>
    Public Sub Listas()
        Responder("getEntidadesApoioCliente", Tabela("Codigo:String", {"C1"}, {"C2"}))
        Assert.Equal({"C1", "C2"}, Entidades.GetInstance().ListaEntidadesApoioCliente().Select(Function(x) x.Codigo))

        Dim lista = Tabela("Entidade:Guid,Nome:String,Particular:Boolean", {E, "Loja", False}, {M, "Ana", True})
        Responder("getEntidades", lista)
        ' TiposEntidade.Prospeto is sent as the number 1. The expected call shows the enum is sent
        ' by value.
        Assert.Equal({E, M}, Entidades.GetInstance().ListaExtra(TiposEntidade.Prospeto).Select(Function(x) x.Entidade))
        Recebeu("getEntidades", "Tipo", 1)
        ' Lista(Nothing) uses the same procedure with Tipo Nothing, and maps Nome and Particular
        ' per row.
        Dim lidas = Entidades.GetInstance().Lista(Nothing)
        Recebeu("getEntidades", "Tipo", Nothing)
        Assert.Equal("Ana", lidas(1).Nome)
        Assert.True(lidas(1).Particular)

        Responder("getEntidadesAtuaisEAntigos", lista.Copy())
        ' TiposEntidade.Cliente is sent as 2 to a separate procedure that returns current and
        ' former entities.
        Assert.Equal("Loja", Entidades.GetInstance().ListaAtuaisEAntigos(TiposEntidade.Cliente)(0).Nome)
        Recebeu("getEntidadesAtuaisEAntigos", "Tipo", 2)

        Responder("getMetodosEntrada", Tabela("Metodo:String,Descricao:String", {"W", "Web"}, {"T", "Telefone"}))
        Assert.Equal({"Web", "Telefone"}, Entidades.GetInstance().getMetodosEntrada().Select(Function(x) x.Descricao))
        Responder("getListaEntidadesSituacoes", Tabela("Situacao:String", {"Ativa"}, {"Perdida"}))
        ' getListaSituacoes returns plain strings from the Situacao column, in row order.
        Assert.Equal({"Ativa", "Perdida"}, Entidades.GetInstance().getListaSituacoes())
    End Sub

    <Fact>
    Public Sub AreasNegocio_NadaQuandoVazio()
        ' With no reply registered, AreasNegocio gives Nothing rather than an empty list.
        Assert.Null(Entidades.GetInstance().AreasNegocio())
        Responder("getAreasNegocio", Tabela("Area:String", {"Retalho"}, {"Industria"}))
        Assert.Equal({"Retalho", "Industria"}, Entidades.GetInstance().AreasNegocio())
    End Sub

    <Fact>
    Public Sub Moradas_Ler_Gravar_Eliminar()
        Responder("getEntidadeMorada", RecolhasTests.Completa(Tabela("Morada:Guid,Nome:String,Cidade:String", {M, "Sede", "Porto"}, {M2, "Armazem", "Faro"}), GetType(clsMorada)))
        ' TiposMorada.Nenhuma is sent as 0. The reply has two rows, and the row whose key matches
        ' M2 is expected to be returned.
        Dim lida = Entidades.GetInstance().getMorada(New EntidadeMorada With {.Entidade = E, .Tipo = TiposMorada.Nenhuma, .Morada = New clsMorada With {.Morada = M2}})
        Recebeu("getEntidadeMorada", "Entidade", E, "Tipo", 0, "Morada", M2)
        Assert.Equal(M2, lida.Morada.Morada)
        Assert.Equal("Faro", lida.Morada.Cidade)

        ' The reply's Chave column carries the key that the server assigns to the new address.
        Responder("GravarEntidadeMorada", Tabela("Chave:Guid", {M}))
        Dim nova As New EntidadeMorada With {.Entidade = E, .Descricao = "", .Novo = True,
            .Morada = New clsMorada With {.Nome = "Sede", .Contacto = "", .Morada1 = "Rua 1", .CodigoPostal = "4000", .Cidade = "Porto", .Pais = "PT"}}
        Entidades.GetInstance().GravarMorada(nova)
        ' Empty Descricao and Contacto, and unset Morada2, Email and address key, are all sent as
        ' Nothing. Tipo defaults to 0.
        Recebeu("GravarEntidadeMorada", "Entidade", E, "Descricao", Nothing, "Tipo", 0, "Morada", Nothing, "Nome", "Sede", "Contacto", Nothing,
                "Morada1", "Rua 1", "Morada2", Nothing, "CodigoPostal", "4000", "Cidade", "Porto", "Pais", "PT", "Email", Nothing)
        ' GravarMorada writes the returned key back into the address and clears Novo. A later save
        ' would then no longer treat it as new.
        Assert.Equal(M, nova.Morada.Morada)
        Assert.False(nova.Novo)

        Entidades.GetInstance().EliminarMorada(New EntidadeMorada With {.Entidade = E, .Morada = New clsMorada With {.Morada = M2}})
        ' Deleting an address sends the entity, the type and the address key.
        Recebeu("eliminarEntidadeMorada", "Entidade", E, "Tipo", 0, "Morada", M2)
    End Sub

    <Fact>
    Public Sub ConverterCliente_PasswordNovaGuardadaComHash()
        Entidades.GetInstance().ConverterCliente(E, "CLI1", "op")
        ' Recebeu returns the matching call, so its remaining values can be inspected.
        Dim c = Recebeu("ConverterEntidadeCliente", "Entidade", E, "CodigoCliente", "CLI1", "Operador", "op")
        Dim password = CStr(c.Valor("Password"))
        Assert.Equal(8, password.Length)
        ' The plain password and its SHA hash are sent together. The hash must equal
        ' Seguranca.Hash of the 8-character password the method generated.
        Assert.Equal(Of Object)(Seguranca.Hash(password, "SHA"), c.Valor("EncriptPassword"))
        Entidades.GetInstance().ConverterCliente(E, "CLI1", "op")
        ' A second conversion is expected to generate a different password, not reuse the first
        ' one.
        Assert.NotEqual(password, Chamada("ConverterEntidadeCliente").Valor("Password"))
    End Sub

    <Fact>
    Public Sub PedidosDeConversao_Registo()
        Entidades.GetInstance().PedidoConversaoCliente(E, "op")
        Recebeu("inserirPedidoConversaoEntidadeCliente", "Entidade", E, "Operador", "op")
        Entidades.GetInstance().ConverterRegisto(M, "C7", "LIS")
        Recebeu("ConverterRegistoEntidade", "ID", M, "Codigo", "C7", "Filial", "LIS")

        ' With no reply the check gives False. A count of 0 also gives False, and a count of 2
        ' gives True.
        Assert.False(Entidades.GetInstance().ExistePedidoConversaoCliente())
        Responder("ExistePedidoConversaoCliente", Tabela("N:Int32", {0}))
        Assert.False(Entidades.GetInstance().ExistePedidoConversaoCliente())
        Responder("ExistePedidoConversaoCliente", Tabela("N:Int32", {2}))
        Assert.True(Entidades.GetInstance().ExistePedidoConversaoCliente())

        Responder("ListaPedidoConversaoCliente", Tabela("Entidade:Guid,Operador:String", {E, "op"}))
        ' ListaPedidoConversaoCliente returns the raw DataTable.
        Assert.Equal(E, Entidades.GetInstance().ListaPedidoConversaoCliente().Rows(0)("Entidade"))

        Dim registo As New Entidade With {.Nome = "Ana", .NIF = "123", .Particular = True, .Morada = New EntidadeMorada With {
            .Morada = New clsMorada With {.Morada1 = "Rua 2", .CodigoPostal = "1000", .Cidade = "Lisboa", .Pais = "PT", .Telefone = "21", .Email = "a@b.pt", .Contacto = "Ana"}}}
        Assert.True(Entidades.GetInstance().InserirRegisto(registo))
        ' InserirRegisto flattens the entity and its address into parameters with their own names.
        ' Morada1 goes to Morada, Cidade to Localidade, and pais, telefone, email and contacto are
        ' in lowercase. The method returns True.
        Recebeu("Inserir_Registo_Clientes", "Nome", "Ana", "Morada", "Rua 2", "CodigoPostal", "1000", "Localidade", "Lisboa", "pais", "PT",
                "telefone", "21", "email", "a@b.pt", "contacto", "Ana", "NIF", "123", "Particular", True)
    End Sub

    <Fact>
    Public Sub Anexos()
        Responder("gravarAnexo", Tabela("Chave:Guid", {M}))
        Dim anexo As New EntidadeAnexo With {.Entidade = E, .Tipo = "T", .Nome = "tabela.pdf", .Caminho = "c:\a"}
        Entidades.GetInstance().InserirAnexo(anexo)
        ' A new attachment has no key yet, so Anexo is sent as Nothing.
        Recebeu("gravarAnexo", "Entidade", E, "Anexo", Nothing, "Tipo", "T", "Nome", "tabela.pdf", "Caminho", "c:\a")
        ' The Chave returned by gravarAnexo is written into the attachment, and EliminarAnexo then
        ' sends only that key.
        Assert.Equal(M, anexo.Anexo)
        Entidades.GetInstance().EliminarAnexo(anexo)
        Recebeu("EliminarAnexo", "Anexo", M)
    End Sub

    ''' <summary>Price rows "Servico|Tipo|Zona|Pacote|Peso|Valor"; names, keys and extras derived from them.</summary>
    Private Shared Function Pesos(ParamArray linhas() As String) As DataTable
        ' Derived columns: each name is "N" plus its code, and ServicoZona is the length of the
        ' zone code. For example, Z1 gives 2 and Z22 gives 3. ServicoPacote is always 9,
        ' PrecoAdicional is 0.5 and ValorMinimoVolume is null.
        Dim t = Tabela("Servico:String,ServicoNome:String,Tipo:String,TipoNome:String,Zona:String,ZonaNome:String,ServicoZona:Int64," &
                       "Pacote:String,PacoteNome:String,ServicoPacote:Int64,PrecoAdicional:Decimal,ValorMinimoVolume:Decimal,Peso:Decimal,Valor:Decimal")
        For Each l In linhas
            Dim p = l.Split("|"c)
            t.Rows.Add(p(0), "N" & p(0), p(1), "N" & p(1), p(2), "N" & p(2), CLng(p(2).Length), p(3), "N" & p(3), 9L, 0.5D, Nothing, CDec(p(4)), CDec(p(5)))
        Next
        Return t
    End Function

    <Fact>
    Public Sub ServicoPesosECustosAdicionais_AgrupaPorTipoZonaPacote()
        Responder("getServicoPesosECustosAdicionaisEntidade",
                  Pesos("24H|N|Z1|P1|1|5", "24H|N|Z1|P1|2|7", "24H|N|Z1|P2|1|6", "24H|N|Z22|P1|1|8", "24H|I|Z3|P1|5|20"),
                  Tabela("Servico:String,CustoAdicional:String,Valor:Decimal", {"24H", "SEG", 1D}), Tabela("Valor:Decimal", {250D}), Tabela("Valor:Decimal"),
                  Tabela("Servico:String,TipoVolume:String,Valor:Decimal", {"24H", "PL", 3.5D}))
        Dim r = Entidades.GetInstance().getServicoPesosECustosAdicionaisEntidade("24H", "C1")
        Recebeu("getServicoPesosECustosAdicionaisEntidade", "Servico", "24H", "Codigo", "C1")
        ' Grouping keeps first-appearance order at each level: Tipo N before I, Z1 before Z22, P1
        ' before P2.
        Assert.Equal({"N", "I"}, r.Tipos.Select(Function(t) t.Tipo))
        ' Descricao comes from TipoNome, which Pesos builds as "N" & "N".
        Assert.Equal("NN", r.Tipos(0).Descricao)
        Dim zonas = r.Tipos(0).Zonas
        Assert.Equal({"Z1", "Z22"}, zonas.Select(Function(z) z.Zona))
        ' ServicoZona for Z22 is the length of "Z22", which is 3.
        Assert.Equal(Of Long?)(3L, zonas(1).ServicoZona)
        Assert.Equal({"P1", "P2"}, zonas(0).Pacotes.Select(Function(p) p.Pacote))
        Dim p1 = zonas(0).Pacotes(0)
        Assert.Equal(Of Long?)(9L, p1.ServicoPacote)
        Assert.Equal(Of Decimal?)(0.5D, p1.PrecoAdicional)
        ' A null ValorMinimoVolume stays Nothing rather than becoming 0.
        Assert.Null(p1.ValorMinimoVolume)
        Assert.Equal({1D, 2D}, p1.Pesos.Select(Function(x) x.Peso))
        Assert.Equal({5D, 7D}, p1.Pesos.Select(Function(x) x.Valor))
        Assert.Equal(1D, Assert.Single(r.CustosAdicionais).Valor)
        Assert.Equal(Of Decimal?)(250D, r.Volumetria)
        ' The empty fourth table gives a TaxaCombustivel of Nothing.
        Assert.Null(r.TaxaCombustivel)
        Assert.Equal(3.5D, Assert.Single(r.TipoVolumesExtras).Valor)
    End Sub

    <Fact>
    Public Sub Tabelas_UmaPorServico_Eliminar()
        Responder("getEntidadeTabelas", Pesos("24H|N|Z1|P1|1|5", "48H|N|Z1|P1|1|9", "24H|N|Z1|P1|2|7"),
                  Tabela("Servico:String,CustoAdicional:String", {"48H", "A"}, {"24H", "B"}, {"48H", "C"}),
                  Tabela("Servico:String,TipoVolume:String,Valor:Decimal", {"24H", "PL", 1D}))
        Dim tabelas = Entidades.GetInstance().getTabelas("C1")
        Recebeu("getEntidadeTabelas", "Codigo", "C1")
        ' One table per service, in first-appearance order. The first and third rows both belong
        ' to 24H and merge into one table even though they are not adjacent.
        Assert.Equal({"24H", "48H"}, tabelas.Select(Function(t) t.Servico))
        Assert.Equal("N48H", tabelas(1).ServicoNome)
        Assert.Equal({5D, 7D}, tabelas(0).Tipos.Single().Zonas.Single().Pacotes.Single().Pesos.Select(Function(x) x.Valor))
        Assert.Equal(9D, tabelas(1).Tipos.Single().Zonas.Single().Pacotes.Single().Pesos.Single().Valor)
        Assert.Equal({1, 2}, tabelas.Select(Function(t) t.CustosAdicionais.Count))
        ' Additional costs are split by Servico and keep their row order: A and C go to 48H, and B
        ' goes to 24H.
        Assert.Equal({"A", "C"}, tabelas(1).CustosAdicionais.Select(Function(c) c.CustoAdicional))
        ' Only 24H has an extra volume type, so 48H gets an empty list rather than Nothing.
        Assert.Equal({1, 0}, tabelas.Select(Function(t) t.TipoVolumesExtras.Count))

        Entidades.GetInstance().EliminarTabelasEntidade("C1", "24H", "op")
        ' Deleting a service's tables sends the code, the service and the operator.
        Recebeu("EliminarEntidadeTabelas", "Codigo", "C1", "Servico", "24H", "Operador", "op")
    End Sub
End Class
