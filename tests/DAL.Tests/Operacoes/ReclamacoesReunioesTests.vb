Imports Classes
Imports DAL

''' <summary>
''' Tests for complaints and meetings. Each one queues canned procedure results, then checks the
''' objects built and the parameters sent.
''' </summary>
Public Class ReclamacoesReunioesTests
    Inherits TesteServidor

    Private Shared ReadOnly G1 As New Guid("11111111-1111-1111-1111-111111111111")
    Private Shared ReadOnly G2 As New Guid("22222222-2222-2222-2222-222222222222")

    <Fact>
    Public Sub TiposReclamacao()
        ' Tipo is an Int16 column and is read back as Int16.
        Responder("getTiposReclamacao", Tabela("Tipo:Int16,Descricao:String", {1S, "Atraso"}, {3S, "Dano"}))
        Assert.Equal({1S, 3S}, Reclamacoes.GetInstance().getTiposReclamacao().Select(Function(t) t.Tipo))
        Responder("getTipoReclamacao", Tabela("Tipo:Int16,Descricao:String", {1S, "Atraso"}, {3S, "Dano"}))
        Assert.Equal("Dano", Reclamacoes.GetInstance().getTipoReclamacao(3).Descricao)
        ' The requested type goes out as an Int16, and getTipoReclamacao returns the matching row
        ' among those received.
        Recebeu("getTipoReclamacao", "Tipo", 3S)
        Assert.Null(Reclamacoes.GetInstance().getTipoReclamacao(9))
    End Sub

    <Fact>
    Public Sub Gravar_Fechar_Reabrir_Inserir_Alterar()
        ' The number returned by GravarReclamacao is copied into r.Numero, and Novo is cleared
        ' once saving succeeds.
        Responder("GravarReclamacao", Tabela("Numero:Int32", {57}))
        Dim r As New Reclamacao With {.Id = G1, .Novo = True, .Operador = "ana", .ObservacoesFecho = "resolvida"}
        Reclamacoes.GetInstance().Gravar(r)
        Assert.Equal(57, r.Numero)
        Assert.False(r.Novo)
        Assert.Contains("<Operador>ana</Operador>", CStr(Chamada("GravarReclamacao").Valor("umaReclamacao")))

        Reclamacoes.GetInstance().Fechar(r)
        Recebeu("FecharReclamacao", "ID", G1, "ObservacoesFecho", "resolvida", "Operador", "ana")
        Reclamacoes.GetInstance().Reabrir(r)
        Recebeu("ReabrirReclamacao", "ID", G1, "Operador", "ana")

        ' Inserir and Alterar only set Novo to True and False; the procedure list below shows that
        ' neither one calls the server.
        Reclamacoes.GetInstance().Inserir(r)
        Assert.True(r.Novo)
        Reclamacoes.GetInstance().Alterar(r)
        Assert.False(r.Novo)
        Assert.Equal({"GravarReclamacao", "FecharReclamacao", "ReabrirReclamacao"}, Procedimentos())
        Reclamacoes.GetInstance().Fechar(New Reclamacao With {.Id = G1})
        ' Unset ObservacoesFecho and Operador go out as Nothing.
        Recebeu("FecharReclamacao", "ObservacoesFecho", Nothing, "Operador", Nothing)
    End Sub

    <Fact>
    Public Sub Anexos_InserirDevolveONumero_Eliminar()
        ' The server returns the new attachment key in column Novo. The still-empty Anexo is sent
        ' as Nothing, and the returned key is then stored in a.Anexo.
        Responder("gravarReclamacaoAnexo", Tabela("Novo:Guid", {G2}))
        Dim a As New ReclamacaoAnexo With {.Reclamacao = G1, .Nome = "foto.jpg", .Caminho = "/a", .Operador = "ana"}
        Reclamacoes.GetInstance().InserirAnexo(a)
        Recebeu("gravarReclamacaoAnexo", "Reclamacao", G1, "Anexo", Nothing, "Nome", "foto.jpg", "Caminho", "/a", "Operador", "ana")
        Assert.Equal(G2, a.Anexo)

        ' Deleting uses the key obtained at insert time.
        Reclamacoes.GetInstance().EliminarAnexo(a)
        Recebeu("EliminarReclamacaoAnexo", "Anexo", G2, "Operador", "ana")
    End Sub

    <Fact>
    Public Sub ListaAbertas_ListaHistorico()
        ' Both complaint lists return the result DataTable as it comes, with no mapping.
        Responder("getReclamacoesAbertas", Tabela("Numero:Int32", {1}, {2}))
        Assert.Equal(2, Reclamacoes.GetInstance().ListaAbertas().Rows.Count)
        Responder("getReclamacoesHistorico", Tabela("Numero:Int32", {4}))
        Assert.Equal(4, Reclamacoes.GetInstance().ListaHistorico(#2026-01-01#, #2026-01-31#).Rows(0)("Numero"))
        Recebeu("getReclamacoesHistorico", "DataInicio", #2026-01-01#, "DataFim", #2026-01-31#)
    End Sub

    <Fact>
    Public Sub Reuniao_Gravar_Eliminar_Ficha()
        ' The GUID returned in column Reuniao becomes the meeting's key.
        Responder("GravarReuniao", Tabela("Reuniao:Guid", {G2}))
        Dim r As New Reuniao With {.DataReuniao = #2026-03-02 10:30:00#, .Comercial = G1, .Novo = True}
        Reunioes.GetInstance().Gravar(r)
        Assert.Equal(G2, r.Reuniao)
        Dim xml = CStr(Chamada("GravarReuniao").Valor("umaReuniao"))
        ' Dates in the serialised meeting are written in ISO form, with date and time.
        Assert.Contains("<DataReuniao>2026-03-02T10:30:00</DataReuniao>", xml)
        Assert.Contains($"<Comercial>{G1}</Comercial>", xml)

        Reunioes.GetInstance().Eliminar(G2)
        Recebeu("eliminarReuniao", "Reuniao", G2)

        ' Ficha picks the row whose Reuniao equals the requested key and returns it with Novo
        ' False. An empty GUID gives Nothing.
        Responder("getReuniao", Tabela("Reuniao:Guid,DataReuniao:DateTime,Tipo:String", {G1, #2026-03-01#, "Visita"}, {G2, #2026-03-02#, "Telefone"}))
        Dim ficha = Reunioes.GetInstance().Ficha(G2)
        Assert.Equal((#2026-03-02#, "Telefone"), (ficha.DataReuniao, ficha.Tipo))
        Assert.False(ficha.Novo)
        Assert.Null(Reunioes.GetInstance().Ficha(Guid.Empty))
    End Sub

    <Fact>
    Public Sub Comercial_DiasEReunioesDoDia()
        Responder("getComercialDiasReuniao", Tabela("Comercial:Guid,Dia:DateTime,Reunioes:Int32", {G1, #2026-03-02#, 3}))
        Dim dia = Assert.Single(Reunioes.GetInstance().getComercialDiasReuniao(G1))
        Assert.Equal(#2026-03-02#, dia.Dia)
        Assert.Equal(3, dia.Reunioes)
        ' A second call, for G2, gives Nothing rather than an empty list.
        Assert.Null(Reunioes.GetInstance().getComercialDiasReuniao(G2))

        Responder("getComercialDiaReunioes", Tabela("Reuniao:Guid,Comercial:Guid,Entidade:Guid", {G2, G1, G2}, {G1, G2, G1}))
        ' Of the two rows, only the one whose Comercial is G1 comes back.
        Dim reuniao = Assert.Single(Reunioes.GetInstance().getComercialDiaReunioes(G1, #2026-03-02#))
        Assert.Equal((G2, G1, G2), (reuniao.Reuniao, reuniao.Comercial, reuniao.Entidade))
        Recebeu("getComercialDiaReunioes", "Comercial", G1, "Dia", #2026-03-02#)
    End Sub

    <Fact>
    Public Sub TiposEMetodosReuniao_NadaQuandoVazio()
        Responder("getTiposReuniao", Tabela("Tipo:String", {"Visita"}, {"Telefone"}))
        Assert.Equal({"Visita", "Telefone"}, Reunioes.GetInstance().TiposReuniao())
        Responder("getMetodosReuniao", Tabela("Metodo:String", {"Presencial"}))
        Assert.Equal({"Presencial"}, Reunioes.GetInstance().MetodosReuniao())

        ' An empty result gives Nothing rather than an empty list.
        Responder("getTiposReuniao", Tabela("Tipo:String"))
        Assert.Null(Reunioes.GetInstance().TiposReuniao())
        ' With the canned responses cleared, no response also gives Nothing.
        Servidor.Limpar()
        Assert.Null(Reunioes.GetInstance().MetodosReuniao())
    End Sub

    <Fact>
    Public Sub ListaDeEntidades_PorTipo()
        Responder("getEntidades", Tabela("Nome:String,Particular:Boolean", {"Prospeto SA", False}, {"Ana", True}))
        ' The entity type goes out as its numeric value, so Cliente is 2, and Particular is read
        ' as a Boolean.
        Dim lista = Reunioes.GetInstance().Lista(TiposEntidade.Cliente)
        Recebeu("getEntidades", "Tipo", 2)
        Assert.Equal("Ana", lista(1).Nome)
        Assert.True(lista(1).Particular)

        ' Nothing as the type is passed on as Nothing.
        Reunioes.GetInstance().Lista(Nothing)
        Recebeu("getEntidades", "Tipo", Nothing)
    End Sub
End Class
