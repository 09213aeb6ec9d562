Imports DAL
Imports Classes

Public Class CodigosPostaisTests
    Inherits TesteServidor

    Private Shared Function Codigos() As DataTable
        Return Tabela("Pais:String,Codigo_Postal:String,Localidade:String", {"PT", "1000-001", "Lisboa"}, {"PT", "4000-001", Nothing})
    End Function

    <Fact>
    Public Sub Escrita_VaziosSeguemComoNull()
        Dim dal = dalCodigos_Postais.GetInstance()
        dal.Inserir(New clsCodigos_Postais With {.Pais = "PT", .Codigo_Postal = "1000-001", .Localidade = ""})
        ' An empty Localidade is expected to reach Inserir_Codigo_Postal as Nothing, while the
        ' filled Pais and Codigo_Postal pass through unchanged.
        Recebeu("Inserir_Codigo_Postal", "Pais", "PT", "Codigo_Postal", "1000-001", "Localidade", Nothing)
        dal.Alterar(New clsCodigos_Postais With {.Pais = "PT", .Localidade = "Lisboa"})
        ' Codigo_Postal was never set on this object, so Alterar_Codigo_Postal is expected to
        ' receive Nothing for it rather than an empty string.
        Recebeu("Alterar_Codigo_Postal", "Codigo_Postal", Nothing, "Localidade", "Lisboa")
        dal.Eliminar("", "1000-001", "Lisboa")
        ' Eliminar takes its three keys positionally; the empty first argument becomes a Nothing
        ' Pais.
        Recebeu("Eliminar_Codigo_Postal", "Pais", Nothing, "Codigo_Postal", "1000-001", "Localidade", "Lisboa")
    End Sub

    <Fact>
    Public Sub Lista_CadaLinhaUmObjeto_Ficha_ChamaOProcedimentoDoCodigoPostal()
        Responder("ver_Codigos_Postais", Codigos())
        Dim lista = dalCodigos_Postais.GetInstance().Lista()
        ' The second row's null Localidade is expected to come back as Nothing, not as an empty
        ' string, so each row maps to one object.
        Assert.Equal({"Lisboa", Nothing}, lista.Select(Function(c) c.Localidade))

        Responder("ver_Codigo_Postal", Codigos())
        Dim ficha = dalCodigos_Postais.GetInstance().Ficha("PT", "4000-001", "")
        Assert.Equal("4000-001", ficha.Codigo_Postal)
        ' The empty Localidade argument of Ficha is sent as Nothing, matching the write methods.
        Recebeu("ver_Codigo_Postal", "Pais", "PT", "Codigo_Postal", "4000-001", "Localidade", Nothing)
        ' A later lookup for another country is expected to yield Nothing rather than throw.
        Assert.Null(dalCodigos_Postais.GetInstance().Ficha("ES", "28001", "Madrid"))
    End Sub

    <Fact>
    Public Sub VerCodigosPostais_EnviaPaisECodigoPorPosicao()
        ' With no table registered for the procedure, Ver_Codigos_Postais is expected to return
        ' Nothing instead of an empty DataTable.
        Assert.Null(dalCodigos_Postais.GetInstance().Ver_Codigos_Postais("PT", "1000"))
        Responder("Pesquisa_codigos_postais", Codigos())
        Dim tabela = dalCodigos_Postais.GetInstance().Ver_Codigos_Postais("PT", "1000")
        Assert.Equal(Of Object)("Lisboa", tabela.Rows(0)("Localidade"))
        Assert.Equal(New Object() {"PT", "1000"}, Chamada("Pesquisa_codigos_postais").Parametros.Select(Function(p) p.Valor))
        ' Pais and code are bound by position: every parameter carries an empty name, so their
        ' order ("PT" then "1000") is what the procedure relies on.
        Assert.All(Chamada("Pesquisa_codigos_postais").Parametros, Sub(p) Assert.Equal("", p.Nome))
    End Sub

    <Fact>
    Public Sub ListaLocalidade_VaziosComoNull()
        Responder("getPaisCodigoPostalLocalidades", Tabela("Pais:String,Codigo_Postal:String,Localidade:String", {"PT", "1000", "Lisboa"}, {"PT", "1000", "Amadora"}, {"ES", Nothing, "Madrid"}))
        ' Only rows whose Pais and Codigo_Postal match the arguments are expected back; the "ES"
        ' row is left out here.
        Assert.Equal({"Lisboa", "Amadora"}, dalCodigos_Postais.GetInstance().ListaLocalidade("PT", "1000").Select(Function(l) l.Localidade))
        Assert.Single(dalCodigos_Postais.GetInstance().ListaLocalidade("ES", ""))
        ' The empty code is sent as Nothing, which is how the "ES" row with a null Codigo_Postal
        ' is the single match.
        Recebeu("getPaisCodigoPostalLocalidades", "Pais", "ES", "Codigo_Postal", Nothing)
    End Sub

    <Fact>
    Public Sub GravarInternos_EnviaAListaEmXml()
        dalCodigos_Postais.GetInstance().GravarInternos(New List(Of CodigoPostalInterno) From {New CodigoPostalInterno With {.Rota = "R1"}, New CodigoPostalInterno()})
        Dim xml = CStr(Chamada("gravarCodigosPostaisInternos").Valor("CodigosPostaisInternos"))
        ' The whole list travels as one XML string in the "CodigosPostaisInternos" parameter, one
        ' child element per item, including the item with no fields set.
        Assert.Equal(2, System.Xml.Linq.XDocument.Parse(xml).Root.Elements().Count())
        Assert.Contains("<Rota>R1</Rota>", xml)
        ' All items go in a single call; no procedure runs once per item.
        Assert.Equal({"gravarCodigosPostaisInternos"}, Procedimentos())
    End Sub

    <Fact>
    Public Sub ListasInternas_CadaUmaDoSeuProcedimento()
        Dim dal = dalCodigos_Postais.GetInstance()
        Dim listas As New Dictionary(Of String, Func(Of List(Of CodigoPostalInterno))) From {
            {"getCodigosPostaisInternos", AddressOf dal.ListaInternos},
            {"getCodigosPostaisInternosSemRotaES", AddressOf dal.ListaInternosSemRotaES},
            {"getCodigosPostaisInternosES", AddressOf dal.ListaInternosRotaES},
            {"getCodigosPostaisGeralSede", AddressOf dal.ListaInternosGeralSede},
            {"getCodigosPostaisInternosTodos", AddressOf dal.ListaInternosTodos}}
        Dim n = 0
        For Each par In listas
            n += 1
            ' The n-th procedure answers with n rows ("1" to "n"), so a list that came from the
            ' wrong procedure would have the wrong length; for example the third entry must see
            ' "1", "2", "3".
            Responder(par.Key, Tabela("Codigo_Postal:String", Enumerable.Range(1, n).Select(Function(i) New Object() {CStr(i)}).ToArray()))
            Assert.Equal(Enumerable.Range(1, n).Select(Function(i) CStr(i)), par.Value()().Select(Function(c) c.Codigo_Postal))
        Next
        ' The procedures must have been called once each, in the dictionary's order.
        Assert.Equal(listas.Keys, Procedimentos())
    End Sub
End Class
