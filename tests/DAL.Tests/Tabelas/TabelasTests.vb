Imports DAL
Imports Classes

Public Class TabelasTests
    Inherits TesteServidor

    <Fact>
    Public Sub Cargos_EscritaListaFicha()
        Dim dal = dalCargos.GetInstance()
        dal.Inserir(New clsCargos With {.Cargo = "Motorista"})
        Recebeu("Inserir_Cargo", "Cargo", "Motorista")
        ' An empty Cargo is expected to reach Alterar_Cargo as the empty string, not as NULL.
        dal.Alterar(New clsCargos With {.Cargo = ""})
        Recebeu("Alterar_Cargo", "Cargo", "")
        dal.Eliminar("Motorista")
        Recebeu("Eliminar_Cargo", "Cargo", "Motorista")

        ' The second row's Nothing becomes DBNull in the answer, and the list is expected to turn
        ' it back into a Nothing Cargo, keeping row order.
        Responder("Ver_Cargos", Tabela("Cargo:String", {"Motorista"}, {Nothing}))
        Assert.Equal({"Motorista", Nothing}, dal.Lista().Select(Function(c) c.Cargo))
        Responder("Ver_Cargo", Tabela("Cargo:String", {"Motorista"}))
        ' The answer holds only "Motorista", yet this lower-case key is still expected to find
        ' that row.
        Assert.Equal("Motorista", dal.Ficha("motorista").Cargo)
        ' With the same one-row answer, a key that matches no row must give Nothing instead of the
        ' first row.
        Assert.Null(dal.Ficha("Gerente"))
    End Sub

    <Fact>
    Public Sub Pesos_EscritaEnviaPesoDecimalEVaziosComoNull()
        Dim dal = dalPesos.GetInstance()
        dal.Inserir(New clsPesos With {.Servico = "24H", .Pacote = "", .Peso = 2.5D})
        Recebeu("Inserir_Peso", "Servico", "24H", "Pacote", Nothing, "Peso", 2.5D)
        ' Servico is never set here, so its Nothing must reach the procedure as NULL.
        dal.Alterar(New clsPesos With {.Pacote = "CX", .Peso = 1D})
        Recebeu("Alterar_Peso", "Servico", Nothing, "Pacote", "CX", "Peso", 1D)
        ' An empty Servico on delete is also expected as NULL, while the weight passes through
        ' unchanged as 30D.
        dal.Eliminar("", "CX", 30D)
        Recebeu("Eliminar_Peso", "Servico", Nothing, "Pacote", "CX", "Peso", 30D)
    End Sub

    ''' <summary>
    ''' A new table is built on each call because a DataTable can belong to only one DataSet, and
    ''' Responder puts every table into a new one. The Copy calls further down exist for the same
    ''' reason.
    ''' </summary>
    Private Shared Function Pesos() As DataTable
        Return Tabela("Servico:String,Pacote:String,Peso:Decimal", {"24H", "CX", 2.5D}, {"48H", Nothing, 10D})
    End Function

    <Fact>
    Public Sub Pesos_ListaEFicha_PesoSegueComoDecimal()
        Responder("ver_Pesos", Pesos())
        Dim lista = dalPesos.GetInstance().Lista()
        ' Index 1 is the 48H row: its DBNull Pacote must come back as Nothing, and its weight must
        ' stay the Decimal 10D.
        Assert.Equal(10D, lista(1).Peso)
        Assert.Null(lista(1).Pacote)

        Responder("ver_Peso", Pesos())
        Dim ficha = dalPesos.GetInstance().Ficha("24H", "CX", 2.5D)
        Assert.Equal(2.5D, ficha.Peso)
        ' Ficha is expected to pass all three key parts to ver_Peso, with the weight as a Decimal.
        Recebeu("ver_Peso", "Servico", "24H", "Pacote", "CX", "Peso", 2.5D)
    End Sub

    <Fact>
    Public Sub RegrasIva_CodigoCharSegueComoTexto()
        Dim dal = dalRegras_Iva.GetInstance()
        ' An empty IVA is sent as NULL. In the update below, the unset Descricao is sent as NULL
        ' too.
        dal.Inserir(New clsRegras_Iva With {.Codigo = "N"c, .Descricao = "Normal", .IVA = ""})
        Recebeu("Inserir_Regra_Iva", "Codigo", "N", "Descricao", "Normal", "IVA", Nothing)
        dal.Alterar(New clsRegras_Iva With {.Codigo = "I"c, .IVA = "23"})
        Recebeu("Alterar_Regra_Iva", "Codigo", "I", "Descricao", Nothing, "IVA", "23")
        dal.Eliminar("I"c)
        Recebeu("Eliminar_Regra_Iva", "Codigo", "I")

        ' The second row's Codigo is the word "Isento", and the list below expects the Char "I",
        ' so only the first character is expected to be kept.
        Dim regras = Tabela("Codigo:String,Descricao:String,IVA:String", {"N", "Normal", "23"}, {"Isento", Nothing, Nothing})
        Responder("ver_Regras_Iva", regras)
        Assert.Equal({"N"c, "I"c}, dal.Lista().Select(Function(r) r.Codigo))
        ' A copy is needed because regras already belongs to the DataSet built for ver_Regras_Iva.
        Responder("ver_Regra_Iva", regras.Copy())
        Dim ficha = dal.Ficha("N"c)
        Assert.Equal("23", ficha.IVA)
        Assert.Equal("N"c, ficha.Codigo)
    End Sub

    <Fact>
    Public Sub Series_EscritaListaFicha()
        Dim dal = dalSeries.GetInstance()
        dal.Inserir(New clsSeries With {.Serie = "A", .Descricao = "", .Por_Defeito = True})
        Recebeu("Inserir_Serie", "Serie", "A", "Descricao", Nothing, "Por_Defeito", True)
        ' Por_Defeito is left unset, so a Boolean's default False is what arrives, not NULL.
        dal.Alterar(New clsSeries With {.Serie = "A", .Descricao = "Geral"})
        Recebeu("Alterar_Serie", "Serie", "A", "Descricao", "Geral", "Por_Defeito", False)
        ' Here an empty key is expected as NULL, whereas the deletes of Tipos_Pacote, Estados,
        ' Empresas and Zonas expect the empty string.
        dal.Eliminar("")
        Recebeu("Eliminar_Serie", "Serie", Nothing)

        Dim series = Tabela("Serie:String,Descricao:String,Por_Defeito:Boolean", {"A", "Geral", True}, {"B", Nothing, Nothing})
        Responder("ver_Series", series)
        Dim lista = dal.Lista()
        Assert.True(lista(0).Por_Defeito)
        ' The B row's DBNull Por_Defeito is expected to read as False.
        Assert.False(lista(1).Por_Defeito)
        Responder("ver_Serie", series.Copy())
        Assert.Equal("Geral", dal.Ficha("A").Descricao)
        Assert.Null(dal.Ficha("C"))
    End Sub

    <Fact>
    Public Sub TipoServico_EscritaListasFicha()
        Dim dal = dalTipo_Servico.GetInstance()
        dal.Inserir(New clsTipo_Servico With {.Tipo = "E", .Descricao = ""})
        Recebeu("Inserir_Tipo_Servico", "Tipo", "E", "Descricao", Nothing)
        dal.Alterar(New clsTipo_Servico With {.Tipo = "E", .Descricao = "Expresso"})
        Recebeu("Alterar_Tipo_Servico", "Tipo", "E", "Descricao", "Expresso")
        ' Eliminar takes a Char, which must reach the procedure as the String "E".
        dal.Eliminar("E"c)
        Recebeu("Eliminar_Tipo_Servico", "Tipo", "E")

        Dim tipos = Tabela("Tipo:String,Descricao:String", {"E", "Expresso"}, {"N", Nothing})
        Responder("ver_Tipos_Servico", tipos)
        Assert.Equal({"Expresso", Nothing}, dal.Lista().Select(Function(t) t.Descricao))
        ' Lista_2 hands back the answer as a DataTable, here with both rows.
        Assert.Equal(2, dal.Lista_2().Rows.Count)
        Responder("ver_Tipo_Servico", tipos.Copy())
        Assert.Equal("Expresso", dal.Ficha("E"c).Descricao)
        ' Ficha also sends its Char key as a String.
        Recebeu("ver_Tipo_Servico", "Tipo", "E")
    End Sub

    <Fact>
    Public Sub TiposPacote_EscritaListasFicha()
        Dim dal = dalTipos_Pacote.GetInstance()
        dal.Inserir(New clsTipos_Pacote With {.Pacote = "CX", .Descricao = "Caixa", .Codigo_UPS = ""})
        Recebeu("Inserir_Tipos_Pacote", "Pacote", "CX", "Descricao", "Caixa", "Codigo_UPS", Nothing)
        dal.Alterar(New clsTipos_Pacote With {.Pacote = "CX", .Codigo_UPS = "02"})
        Recebeu("Alterar_Tipos_Pacote", "Pacote", "CX", "Descricao", Nothing, "Codigo_UPS", "02")
        ' The empty Pacote on delete stays the empty string, although the empty Codigo_UPS on
        ' insert became NULL.
        dal.Eliminar("")
        Recebeu("Eliminar_Tipos_Pacote", "Pacote", "")

        Dim pacotes = Tabela("Pacote:String,Descricao:String,Codigo_UPS:String", {"CX", "Caixa", "02"}, {"ENV", "Envelope", Nothing})
        Responder("ver_Tipos_Pacotes", pacotes)
        Assert.Equal({"02", Nothing}, dal.Lista().Select(Function(p) p.Codigo_UPS))
        ' Lista_2 keeps all three columns of the answer.
        Assert.Equal(3, dal.Lista_2().Columns.Count)
        Responder("ver_Tipo_Pacote", pacotes.Copy())
        Assert.Equal("Envelope", dal.Ficha("ENV").Descricao)
    End Sub

    <Fact>
    Public Sub TiposDestinatario_EscritaListaFicha()
        Dim dal = dalTiposDestinatario.GetInstance()
        dal.Inserir(New clsTiposDestinatario With {.TipoDestinatario = "P", .Descricao = ""})
        Recebeu("Inserir_TiposDestinatario", "TipoDestinatario", "P", "Descricao", Nothing)
        dal.Alterar(New clsTiposDestinatario With {.TipoDestinatario = "P", .Descricao = "Particular"})
        ' Only Descricao is checked on the update; the key parameter is not asserted.
        Recebeu("Alterar_TiposDestinatario", "Descricao", "Particular")
        dal.Eliminar("P"c)
        Recebeu("Eliminar_TiposDestinatario", "TipoDestinatario", "P")

        ' Only this one answer is registered, yet both Lista and Ficha read it. The check after
        ' Ficha shows that Ficha also calls ver_TiposDestinatario, passing its Char key as a
        ' String.
        Responder("ver_TiposDestinatario", Tabela("TipoDestinatario:String,Descricao:String", {"P", "Particular"}, {"E", "Empresa"}))
        Assert.Equal(2, dal.Lista().Count)
        Assert.Equal("Empresa", dal.Ficha("E"c).Descricao)
        Recebeu("ver_TiposDestinatario", "TipoDestinatario", "E")
    End Sub

    <Fact>
    Public Sub Estados_EscritaListasFicha()
        Dim dal = dalEstados.GetInstance()
        dal.Inserir(New clsEstados With {.Estado = ""})
        Recebeu("Inserir_Estado", "Estado", Nothing)
        dal.Alterar(New clsEstados With {.Estado = "Entregue"})
        Recebeu("Alterar_Estado", "Estado", "Entregue")
        dal.Eliminar("")
        Recebeu("Eliminar_Estado", "Estado", "")

        ' Each procedure gets its own freshly built table, since one DataTable cannot be added to
        ' the four DataSets that Responder creates.
        For Each p In {"ver_Estados", "ver_Estados_PDAs", "VerEstadosInternos", "ver_Estado"}
            Responder(p, Tabela("Estado:String", {"Entregue"}, {Nothing}))
        Next
        Assert.Equal({"Entregue", Nothing}, dal.Lista().Select(Function(e) e.Estado))
        ' ListaPDAs is expected to keep the row whose Estado is DBNull, giving two entries.
        Assert.Equal(2, dal.ListaPDAs().Count)
        Assert.Equal({"Entregue", Nothing}, dal.ListaEstadosInternos().Select(Function(e) e.Estado))
        ' The lower-case key still finds "Entregue", while "Devolvido", absent from the answer,
        ' gives Nothing.
        Assert.Equal("Entregue", dal.Ficha("entregue").Estado)
        Assert.Null(dal.Ficha("Devolvido"))
    End Sub

    <Fact>
    Public Sub Estados_ListaIncidencias_ProdutoEnviaPOutrosR()
        ' One answer serves both kinds of incidence. The rows are expected to be split by Tipo, so
        ' Produto yields the single P row and Recolha both R rows.
        Responder("verIncidencias", Tabela("Tipo:String,Descricao:String", {"P", "Avaria"}, {"R", "Ausente"}, {"R", "Recusado"}))
        Assert.Equal("Avaria", Assert.Single(dalEstados.GetInstance().ListaIncidencias(TiposIncidencia.Produto)).Descricao)
        ' Produto maps to the parameter value "P", and below, Recolha maps to "R".
        Recebeu("verIncidencias", "Tipo", "P")
        Assert.Equal(2, dalEstados.GetInstance().ListaIncidencias(TiposIncidencia.Recolha).Count)
        Recebeu("verIncidencias", "Tipo", "R")
    End Sub

    ''' <summary>
    ''' Each call builds a new table, so the loop below can hand one to each of the four procedures.
    ''' </summary>
    Private Shared Function Empresas() As DataTable
        Return Tabela("Empresa:String,Nome:String,Ativo:Boolean", {"UPS", "United", True}, {"DHL", Nothing, False})
    End Function

    <Fact>
    Public Sub Empresas_EscritaListasFicha()
        Dim dal = dalEmpresas.GetInstance()
        dal.Inserir(New clsEmpresas With {.Empresa = "UPS", .Nome = ""})
        Recebeu("Inserir_Empresa", "Empresa", "UPS", "Nome", Nothing)
        ' An empty Empresa is expected as NULL on update, but as the empty string in the delete
        ' that follows.
        dal.Alterar(New clsEmpresas With {.Empresa = "", .Nome = "United"})
        Recebeu("Alterar_Empresa", "Empresa", Nothing, "Nome", "United")
        dal.Eliminar("")
        Recebeu("Eliminar_Empresa", "Empresa", "")

        For Each p In {"ver_Empresas", "ver_Empresas_Seguimento", "ver_Empresas_Ativas", "ver_Empresa"}
            Responder(p, Empresas())
        Next
        Assert.Equal({True, False}, dal.Lista().Select(Function(e) e.Ativo))
        ' ListaAtivas is expected to return the answer's rows as they come, including the DHL row
        ' whose Ativo is False.
        Assert.Equal({True, False}, dal.ListaAtivas().Select(Function(e) e.Ativo))
        Assert.Equal({"United", Nothing}, dal.ListaEmpresasAtivas().Select(Function(e) e.Nome))
        Dim ficha = dal.Ficha("UPS")
        Assert.Equal("United", ficha.Nome)
        ' Ficha fills Nome from the UPS row, but Ativo is expected to stay False whatever that row
        ' holds.
        Assert.False(ficha.Ativo)
    End Sub

    <Fact>
    Public Sub Empresas_ServicosSeguimento_TodosPrimeiro()
        Responder("ver_Empresa_Servicos_Seguimento", Tabela("Codigo:String,Nome:String,Empresa:String", {"S1", "Standard", "UPS"}, {"X1", "Express", "DHL"}))
        Dim lista = dalEmpresas.GetInstance().getEmpresaServicosSeguimento("DHL")
        Assert.Equal({"", "X1"}, lista.Select(Function(s) s.Codigo))
        Assert.Equal({"Todos", "Express"}, lista.Select(Function(s) s.Nome))
        Assert.Equal("Todos", Assert.Single(dalEmpresas.GetInstance().getEmpresaServicosSeguimento("")).Nome)
        Recebeu("ver_Empresa_Servicos_Seguimento", "Empresa", Nothing)
    End Sub

    <Fact>
    Public Sub EmpresaServicos_EscritaListaFicha()
        Dim dal = dalEmpresa_Servicos.GetInstance()
        dal.Inserir(New clsEmpresa_Servicos With {.Empresa = "UPS", .Servico = "", .Nome = "Standard"})
        Recebeu("Inserir_Empresa_Servico", "Empresa", "UPS", "Servico", Nothing, "Nome", "Standard")
        ' The unset Nome on update is expected as NULL.
        dal.Alterar(New clsEmpresa_Servicos With {.Empresa = "UPS", .Servico = "S1"})
        Recebeu("Alterar_Empresa_Servico", "Servico", "S1", "Nome", Nothing)
        ' The empty Empresa on delete is expected as NULL.
        dal.Eliminar("", "S1")
        Recebeu("Eliminar_Empresa_Servico", "Empresa", Nothing, "Servico", "S1")

        Dim servicos = Tabela("Empresa:String,Servico:String,Nome:String", {"UPS", "S1", "Standard"}, {"DHL", "X1", Nothing})
        Responder("ver_Empresa_Servicos", servicos)
        ' Lista filters the answer by the company given, so only the UPS row remains.
        Assert.Equal("Standard", Assert.Single(dal.Lista("UPS")).Nome)
        Responder("ver_Empresa_Servico", servicos.Copy())
        Dim ficha = dal.Ficha("DHL", "X1")
        ' The DHL row's DBNull Nome comes back as Nothing.
        Assert.Null(ficha.Nome)
        Recebeu("ver_Empresa_Servico", "Empresa", "DHL", "Servico", "X1")
    End Sub

    <Fact>
    Public Sub ServicoPacotes_EscritaListasFicha()
        Dim dal = dalServico_Pacotes.GetInstance()
        dal.Inserir(New clsServico_Pacotes With {.Servico = "24H", .Pacotes = ""})
        Recebeu("Inserir_Servico_Pacote", "Servico", "24H", "Pacotes", Nothing)
        dal.Alterar(New clsServico_Pacotes With {.Pacotes = "CX"})
        Recebeu("Alterar_Servico_Pacote", "Servico", Nothing, "Pacotes", "CX")
        dal.Eliminar("24H", "")
        ' On delete the empty Pacotes stays the empty string, though on insert it became NULL.
        Recebeu("Eliminar_Servico_Pacote", "Servico", "24H", "Pacotes", "")

        For Each p In {"ver_Servico_Pacotes", "ver_Servico_Pacotes_Completo", "ver_Servico_Pacote"}
            Responder(p, Tabela("Servico:String,Pacotes:String", {"24H", "CX"}, {"48H", "ENV"}))
        Next
        Assert.Equal(2, dal.Lista().Count)
        ' ListaCompleta is expected to keep only the rows of the service given.
        Assert.Equal("ENV", Assert.Single(dal.ListaCompleta("48H")).Pacotes)
        Assert.Equal("24H", dal.Ficha("24H", "CX").Servico)
        ' Both keys must match the same row. 24H and ENV both occur, but not together, so the
        ' result is Nothing.
        Assert.Null(dal.Ficha("24H", "ENV"))
    End Sub

    <Fact>
    Public Sub Mencad_EscritaListaFicha()
        Dim dal = dalMencad.GetInstance()
        dal.Inserir(New clsMencad With {.Pais = "PT", .Codigo_Postal = "1000", .Procedencia = "", .Zona = "Z1", .Terminal = "LIS"})
        Recebeu("Inserir_Mencad", "Pais", "PT", "Codigo_Postal", "1000", "Procedencia", Nothing, "Zona", "Z1", "Terminal", "LIS")
        dal.Alterar(New clsMencad With {.Pais = "PT", .Codigo_Postal = "1000", .Procedencia = "N"})
        ' The update sends the unset Zona and Terminal as NULL.
        Recebeu("Alterar_Mencad", "Procedencia", "N", "Zona", Nothing, "Terminal", Nothing)
        dal.Eliminar("PT", "")
        Recebeu("Eliminar_Mencad", "Pais", "PT", "Codigo_Postal", "")

        ' Only ver_Mencad is answered, and both Lista and Ficha are expected to read it.
        Responder("ver_Mencad", Tabela("Pais:String,Codigo_Postal:String,Procedencia:String,Zona:String,Terminal:String",
                                       {"PT", "1000", "N", "Z1", "LIS"}, {"PT", "4000", Nothing, "Z2", "OPO"}))
        Assert.Equal({"LIS", "OPO"}, dal.Lista().Select(Function(m) m.Terminal))
        ' The second key part picks the 4000 row, whose DBNull Procedencia must come back as
        ' Nothing.
        Dim ficha = dal.Ficha("PT", "4000")
        Assert.Equal("Z2", ficha.Zona)
        Assert.Null(ficha.Procedencia)
    End Sub
End Class
