Imports DAL
Imports Classes

''' <summary>Waybills handed to external carriers, proofs of delivery and export to the accounting system.</summary>
Public Class ExternasTests
    Inherits CartasPorteColunasBase

    Private Shared ReadOnly G1 As Guid = Guid.NewGuid(), G2 As Guid = Guid.NewGuid()

    ''' <summary>
    ''' The first note (G1) has amounts, billing account, audited weight and cash on delivery
    ''' filled; the second (G2) has little beyond PrecoManual, which shows how missing columns are
    ''' read.
    ''' </summary>
    Private Shared Function Notas() As DataTable
        Return Larga(ColunasCP,
            {"ID", G1, "Carta_Porte", 10, "Serie", "A", "Cliente", "c1", "Valor", 12.5D, "Total_Pacotes", 3S, "Data", #2024-05-06#,
             "Conta_Faturacao", "CF1", "PesoAuditado", 7.25D, "Contra_Reembolso", True},
            {"ID", G2, "Carta_Porte", 11, "Serie", "B", "Cliente", "c2", "PrecoManual", 4D})
    End Function

    Private Shared Function LinhasNotas() As DataTable
        ' Holds two lines for G1 and one for G2, joined to their notes through ID_Carta_Porte.
        Return Tabela("ID_Carta_Porte:Guid,Linha:Int32", {G1, 1}, {G1, 2}, {G2, 3})
    End Function

    <Fact>
    Public Sub Lista_Cartas_Porte_N_Ext_MapeiaECarregaAsGuiasDeCadaNota()
        ' The second table holds a guide row, which is what leads to the Lista_Guias calls; its
        ' own content is not used for the guides.
        Responder("Ver_Cartas_Porte_N_Ext", Notas(), Tabela("Guia:String", {"x"}))
        Responder("Lista_Guias", Tabela("Guia:String,Cliente:String,Carta_Porte:Int32,Serie:String", {"G-1", "c1", 10, "A"}, {"G-2", "c1", 10, "A"}, {"G-3", "c2", 11, "B"}))
        Dim l = Cp().Lista_Cartas_Porte_N_Ext("E1", New List(Of String) From {"A10", "B11"})
        Recebeu("Ver_Cartas_Porte_N_Ext", "Empresa", "E1", "CartasPorte", "<CARTASPORTE><CARTAPORTE>A10</CARTAPORTE><CARTAPORTE>B11</CARTAPORTE></CARTASPORTE>")
        ' The Guid ID is exposed as its string form.
        Assert.Equal(G1.ToString(), l(0).ID)
        Assert.Equal(12.5D, l(0).Valor.Value)
        ' Conta_Faturacao maps to Cliente_Conta_Faturacao.
        Assert.Equal("CF1", l(0).Cliente_Conta_Faturacao)
        ' A note without PrecoManual gets 0, and the second note keeps its 4.
        Assert.Equal(0D, l(0).PrecoManual)
        Assert.Equal(4D, l(1).PrecoManual)
        ' Guides are expected per note by client, waybill and series: G-1 and G-2 for c1/10/A, and
        ' G-3 for c2/11/B.
        Assert.Equal({"G-1", "G-2"}, l(0).Lista_Guias)
        Assert.Equal({"G-3"}, l(1).Lista_Guias)
        Recebeu("Lista_Guias", "Cliente", "c2", "Carta_Porte", 11, "Serie", "B")
    End Sub

    <Fact>
    Public Sub Lista_Cartas_Porte_N_Ext_SemGuiasNaoChamaListaGuias_EComUmSoResultadoDevolveVazia()
        Responder("Ver_Cartas_Porte_N_Ext", Notas(), Tabela("Guia:String"))
        ' An empty guide table leaves Lista_Guias as Nothing and skips the Lista_Guias procedure.
        Assert.Null(Cp().Lista_Cartas_Porte_N_Ext("E1", New List(Of String) From {"A10"})(0).Lista_Guias)
        Responder("Ver_Cartas_Porte_N_Ext", Notas())
        ' With only the notes table in the response, the result is expected to be empty.
        Assert.Empty(Cp().Lista_Cartas_Porte_N_Ext("E1", New List(Of String)))
        ' An empty code list still goes out, as one empty CARTAPORTE element.
        Recebeu("Ver_Cartas_Porte_N_Ext", "CartasPorte", "<CARTASPORTE><CARTAPORTE></CARTAPORTE></CARTASPORTE>")
        Assert.DoesNotContain("Lista_Guias", Procedimentos())
    End Sub

    <Fact>
    Public Sub Lista_Cartas_Porte_N_Ext_UPS_DaACadaNotaAsSuasLinhas()
        Responder("Ver_Cartas_Porte_N_Ext_UPS", Notas(), LinhasNotas())
        Dim l = Cp().Lista_Cartas_Porte_N_Ext_UPS(New List(Of String) From {"ABC12345X", "DEF00001"})
        ' Each code is split into leading letters and the digits after them: "ABC12345X" becomes
        ' ABC and 12345 with the trailing X dropped, and "DEF00001" keeps its leading zeros as
        ' 00001.
        Recebeu("Ver_Cartas_Porte_N_Ext_UPS", "CartasPorte", "<CARTASPORTE><CARTAPORTE><SERIE>ABC</SERIE><NUMERO>12345</NUMERO></CARTAPORTE><CARTAPORTE><SERIE>DEF</SERIE><NUMERO>00001</NUMERO></CARTAPORTE></CARTASPORTE>")
        Assert.Equal(7.25D, l(0).PesoAuditado.Value)
        Assert.Equal(CShort(3), l(0).Total_Pacotes.Value)
        Assert.Equal({1, 2}, l(0).Linhas_Carta_Porte.Select(Function(r) CInt(r("Linha"))))
        Assert.Equal(3, CInt(Assert.Single(l(1).Linhas_Carta_Porte)("Linha")))
    End Sub

    <Fact>
    Public Sub Lista_Cartas_Porte_N_Ext_Tipsa_DaACadaNotaAsSuasLinhas()
        Responder("Ver_Cartas_Porte_N_Ext_TIPSA", Notas(), LinhasNotas())
        ' The TIPSA query adds the company, and the date and cash-on-delivery flag come back as
        ' nullable values.
        Dim l = Cp().Lista_Cartas_Porte_N_Ext_Tipsa("E2", New List(Of String) From {"A10"})
        Recebeu("Ver_Cartas_Porte_N_Ext_TIPSA", "Empresa", "E2", "CartasPorte", "<CARTASPORTE><CARTAPORTE>A10</CARTAPORTE></CARTASPORTE>")
        Assert.Equal(#2024-05-06#, l(0).Data.Value)
        Assert.True(l(0).Contra_Reembolso.Value)
        Assert.Equal(2, l(0).Linhas_Carta_Porte.Length)
        Assert.Single(l(1).Linhas_Carta_Porte)
    End Sub

    <Fact>
    Public Sub Ver_Carta_Porte_N_Ext_PrimeiraNotaComExtras_OuNothing()
        ' Ver_Carta_Porte_N_Ext uses the UPS procedure, with the waybill code sent unchanged as
        ' Cartas_Porte; the extra row is tied to G1.
        Responder("Ver_Carta_Porte_N_Ext_UPS", Notas(), Linhas({"CartaPorte", G1, "Extra", "SAB", "Valor", 2.5D}))
        Dim c = Cp().Ver_Carta_Porte_N_Ext("E3", "A10")
        Recebeu("Ver_Carta_Porte_N_Ext_UPS", "Empresa", "E3", "Cartas_Porte", "A10")
        Assert.Equal(10, c.Carta_Porte.Value)
        Assert.Equal(CShort(3), c.Total_Pacotes.Value)
        Assert.Equal(2.5D, Assert.Single(c.Extras).Valor.Value)
        Assert.Equal(G1, c.Extras(0).CartaPorte)
        ' With no note rows, the result is Nothing.
        Responder("Ver_Carta_Porte_N_Ext_UPS", Larga(ColunasCP), Linhas())
        Assert.Null(Cp().Ver_Carta_Porte_N_Ext("E3", "A10"))
    End Sub

    <Fact>
    Public Sub UPS_InserirCartasPorte_ExistTrackingNumbers_getContas()
        Cp().InserirCartasPorteUPS(New List(Of clsCartas_Porte) From {New clsCartas_Porte With {.Carta_Porte = 77, .Serie = "U"}})
        ' The waybills go as one XML parameter with an element per property, so number 77 and
        ' series U appear as their own elements.
        Dim xml = CStr(Chamada("InserirCartasPorteUPS").Valor("CartasPorte"))
        Assert.Contains("<Carta_Porte>77</Carta_Porte>", xml)
        Assert.Contains("<Serie>U</Serie>", xml)

        Responder("ExistTrackingNumbers", Tabela("Carta_Porte_Ext:String", {"1Z1"}, {"1Z3"}))
        ' The result repeats what the procedure returned, so 1Z3 comes back although it was not
        ' asked for, and 1Z2 is left out.
        Assert.Equal({"1Z1", "1Z3"}, Cp().ExistTrackingNumbers(New List(Of String) From {"1Z1", "1Z2"}))
        Assert.Contains("<string>1Z2</string>", CStr(Chamada("ExistTrackingNumbers").Valor("TrackingNumbers")))

        Responder("getContasUPS", Tabela("Conta:String,Pais:String,PaisNome:String", {"A1B2", "PT", "Portugal"}))
        Assert.Equal("Portugal", Assert.Single(Cp().getContasUPS()).PaisNome)
    End Sub

    <Fact>
    Public Sub ProvasEntrega_Registar_Int_PODsDigitais()
        ' The external company, the external number and the proof link are sent as three named
        ' parameters.
        Cp().Registar_Provas_Entrega("UPS", "1Z9", "http://p/1")
        Recebeu("Inserir_Prova_Entrega_2", "Empresa_Externa", "UPS", "Num_Carta_Porte_Ext", "1Z9", "Prova_Entrega", "http://p/1")
        ' The internal variant takes the waybill number as text, along with the name of the
        ' signer.
        Cp().Registar_Provas_Entrega_Int("A", "123", "Rui", "http://p/2")
        Recebeu("Inserir_Prova_Entrega_Int", "Serie", "A", "Carta_Porte", "123", "Assinatura", "Rui", "Prova_Entrega", "http://p/2")

        Responder("getPODsDigitais", Tabela("ID:Guid", {G1}, {G2}))
        Assert.Equal({G1, G2}, Cp().getPODsDigitais().Select(Function(p) p.ID))
        Cp().EliminarPODsDigitais(New List(Of Guid) From {G1})
        ' The IDs to delete are sent inside guid elements in one XML parameter.
        Assert.Contains($"<guid>{G1}</guid>", CStr(Chamada("EliminarPODsDigitais").Valor("PODs")))
    End Sub

    <Fact>
    Public Sub Ver_Cartas_Porte_Exportar_AgrupaAsNotasPorClienteFaturado()
        ' Holds two billed clients: client 1 has a username and country, and client 2 has only a
        ' name, to show a client with no notes.
        Dim clientes = Larga({"id", "Nome", "Username", "Morada", "Codigo_Postal", "Localidade", "PaisNome", "Telefone", "Email", "Contacto", "Filial"},
                             {"id", 1, "Username", "c1", "PaisNome", "Portugal"}, {"id", 2, "Nome", "Sem notas"})
        ' Notes are tied to clients through FacturarContador: two belong to client 1, and the one
        ' with 9 matches no client.
        Dim notasExp = Larga(ColunasCP, {"FacturarContador", 1, "EnviarExportacao", True, "Carta_Porte", 5, "PaisNomeRemetente", "Espanha", "ServicoNome", "24 Horas", "Total_Kgs", 1.5D},
                             {"FacturarContador", 1, "Carta_Porte", 6}, {"FacturarContador", 9, "Carta_Porte", 7})
        Responder("ver_Cartas_Porte_Exportar", clientes, notasExp, Larga({"x"}))
        Dim l = Cp().Ver_Cartas_Porte_Exportar("E1", Nothing)
        Recebeu("ver_Cartas_Porte_Exportar", "Empresa", "E1", "Servico", Nothing)
        ' One entry per client row, so the note with 9 is dropped and client 2 still appears.
        Assert.Equal(2, l.Count)
        Assert.Equal("Portugal", l(0).Pais)
        ' A missing name comes back as an empty string.
        Assert.Equal("", l(0).Nome)
        Assert.Equal({5, 6}, l(0).CartasPorte.Select(Function(c) c.Carta_Porte))
        Dim n = l(0).CartasPorte(0)
        ' Selecionada follows EnviarExportacao.
        Assert.True(n.Selecionada)
        Assert.Equal("Espanha", n.PaisRemetente)
        Assert.Equal("24 Horas", n.NomeServico)
        Assert.Equal(1.5D, n.Total_Kgs)
        ' Percentages that are missing read as 0.
        Assert.Equal(0D, n.Contra_Reembolso_Percentagem)
        Assert.Empty(l(1).CartasPorte)

        ' With no client rows the result is empty; the service list goes out as XML and the
        ' Nothing company as Nothing.
        Responder("ver_Cartas_Porte_Exportar", Larga({"id"}), Larga({"x"}))
        Assert.Empty(Cp().Ver_Cartas_Porte_Exportar(Nothing, New List(Of String) From {"24H", "48H"}))
        Recebeu("ver_Cartas_Porte_Exportar", "Empresa", Nothing, "Servico", "<Servicos><Servico>24H</Servico><Servico>48H</Servico></Servicos>")
    End Sub

    <Fact>
    Public Sub RegistarExportacao_RecolhaExportacao_AnularExportacao()
        Cp().RegistarExportacao(New List(Of String))
        Cp().AnularExportacao("", 5, "op")
        Cp().AnularExportacao("A", 0, "op")
        ' An empty ID list, an empty series or a zero number are all expected to make no call.
        Assert.Empty(Procedimentos())

        Cp().RegistarExportacao(New List(Of String) From {"x", "y"})
        Recebeu("RegistarCartaPorteExportacao", "IDs", "<IDS><ID>x</ID><ID>y</ID></IDS>")
        Cp().RegistarRecolhaExportacao(New List(Of String))
        ' Unlike the export record, an empty list still calls the collection procedure, with one
        ' empty ID element.
        Recebeu("RegistarCartaPorteRecolhaExportacao", "IDs", "<IDS><ID></ID></IDS>")
        Cp().AnularExportacao("A", 5, "op")
        Recebeu("Anular_Exportacao", "Serie", "A", "Carta_Porte", 5, "Operador", "op")
    End Sub
End Class
