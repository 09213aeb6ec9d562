Imports Classes
Imports DAL

Public Class TaxasPicagensTests
    Inherits TesteServidor

    ''' <summary>
    ''' Builds a fresh table on each call, so every queued response has its own instance.
    ''' </summary>
    Private Shared Function Taxas() As DataTable
        Return Tabela("Servico:String,Valor:Decimal", {"24H", 12.5D}, {"48H", 10D})
    End Function

    <Fact>
    Public Sub TaxasCombustivel_Listas()
        Responder("getTaxasCombustivel", Taxas())
        ' Each fuel-tax list maps Servico and Valor per row, in row order.
        Assert.Equal({12.5D, 10D}, TaxasCombustivel.GetInstance().Lista().Select(Function(t) t.Valor))
        Responder("getUltimasTaxasCombustivelData", Taxas())
        Assert.Equal({"24H", "48H"}, TaxasCombustivel.GetInstance().getUltimasTaxasCombustivelData().Select(Function(t) t.Servico))
        Responder("getTaxasCombustivelData", Taxas())
        ' The dated list sends the requested date as Data.
        Assert.Equal(10D, TaxasCombustivel.GetInstance().getTaxasCombustivelData(#2026-06-01#)(1).Valor)
        Recebeu("getTaxasCombustivelData", "Data", #2026-06-01#)
        Responder("getTaxasCombustivelDatas", Tabela("Data:DateTime", {#2026-06-01#}))
        Assert.Equal(#2026-06-01#, Assert.Single(TaxasCombustivel.GetInstance().getTaxasCombustivelDatas()).Data)
    End Sub

    <Fact>
    Public Sub TaxasCombustivel_Inserir_Eliminar()
        ' The second tax is left empty, and the whole list is serialised into the Taxas parameter.
        Dim taxas As New List(Of TaxaCombustivel) From {New TaxaCombustivel With {.Servico = "24H", .Valor = 12.5D}, New TaxaCombustivel()}
        TaxasCombustivel.GetInstance().Inserir(#2026-06-01#, taxas, "ana", 1.459D)
        Recebeu("InserirTaxasCombustivel", "Data", #2026-06-01#, "Operador", "ana", "ValorGasoleoReferencia", 1.459D)
        ' Decimals are written with a dot, so 12.5D appears as "12.5".
        Assert.Contains("<Valor>12.5</Valor>", CStr(Chamada("InserirTaxasCombustivel").Valor("Taxas")))
        TaxasCombustivel.GetInstance().Eliminar(#2026-06-01#, "rui")
        Recebeu("EliminarTaxasData", "Data", #2026-06-01#, "Operador", "rui")
    End Sub

    <Fact>
    Public Sub TaxasComReferenciaGasoleo_DuasETresRespostas()
        ' This procedure answers with two tables, the taxes and then the diesel reference value.
        Responder("getTaxasCombustiveleReferenciaGasoleoData", Taxas(), Tabela("Valor:Decimal", {1.459D}))
        Dim r = TaxasCombustivel.GetInstance().getTaxasCombustiveleReferenciaGasoleoData(#2026-06-01#)
        Assert.Equal("48H", r.Taxas(1).Servico)
        Assert.Equal(1.459D, r.ValorGasoleoReferencia)
        ' With two tables, r.Data is the requested date, since the server sends none back.
        Assert.Equal(#2026-06-01#, r.Data)
        Recebeu("getTaxasCombustiveleReferenciaGasoleoData", "Data", #2026-06-01#)

        ' The "latest" variant answers with a third table, and r.Data is read from it, as 15 May
        ' here.
        Responder("getUltimasTaxasCombustiveleReferenciaGasoleoData", Taxas(), Tabela("Valor:Decimal", {1.52D}), Tabela("Data:DateTime", {#2026-05-15#}))
        r = TaxasCombustivel.GetInstance().getUltimasTaxasCombustiveleReferenciaGasoleoData()
        Assert.Equal(12.5D, r.Taxas(0).Valor)
        Assert.Equal(1.52D, r.ValorGasoleoReferencia)
        Assert.Equal(#2026-05-15#, r.Data)
    End Sub

    <Fact>
    Public Sub Sessao_Inserir_Caixa_Erro_Fechar_EliminarCartaPorte()
        ' The new session key returned in column Nova is written back into s.Sessao.
        Responder("InsertSessaoPicagem", Tabela("Nova:String", {"S-9"}))
        Dim s As New SessaoPicagem With {.Operador = "ana", .Empresa = "E1"}
        SessoesPicagem.GetInstance().Inserir(s)
        Assert.Equal("S-9", s.Sessao)
        Recebeu("InsertSessaoPicagem", "Operador", "ana", "Empresa", "E1")

        SessoesPicagem.GetInstance().InserirCaixa(New SessaoPicagemCaixa With {.Sessao = "S-9", .Serie = "A", .Carta_Porte = 123, .Pacote = 2})
        ' Carta_Porte goes out as an Int32 and Pacote as an Int16, 2S.
        Recebeu("InsertSessaoPicagemCaixa", "Sessao", "S-9", "Serie", "A", "Carta_Porte", 123, "Pacote", 2S)
        SessoesPicagem.GetInstance().InserirErro(New SessaoPicagemErro With {.Sessao = "S-9", .Tipo = "T", .Erro = "falta"})
        Recebeu("InsertSessaoPicagemErro", "Sessao", "S-9", "Tipo", "T", "Erro", "falta")
        SessoesPicagem.GetInstance().Fechar("S-9")
        Recebeu("FecharSessaoPicagem", "Sessao", "S-9")
        ' The deletion parameters are named SessaoPicagem and CartaPorte, not Sessao.
        SessoesPicagem.GetInstance().EliminarCartaPorte("S-9", "A123", "rui")
        Recebeu("EliminarSessaoPicagemCartaPorte", "SessaoPicagem", "S-9", "CartaPorte", "A123", "Operador", "rui")
    End Sub

    <Fact>
    Public Sub Sessao_Leituras_VaziosNulos_ErroSoDasQueFalham()
        Dim p As New Picagem With {.Barcode = "X1", .Operador = "ana", .Estado = "", .Data = #2026-06-01 09:00:00#}
        SessoesPicagem.GetInstance().InserirLeitura(p)
        ' The empty Estado and the unset Localizacao and SessaoPicagem go out as Nothing.
        Recebeu("RegistarSessaoPicagemLeitura", "Barcode", "X1", "Estado", Nothing, "Data", #2026-06-01 09:00:00#, "Localizacao", Nothing, "SessaoPicagem", Nothing)

        Servidor.Limpar()
        Dim falha As New Picagem With {.Barcode = "X2", .Data = Date.MinValue}
        Dim ultima As New Picagem With {.Barcode = "X3", .Estado = "OK", .SessaoPicagem = "S-9", .Data = #2026-06-01#}
        ' InserirLeituras returns an entry only for readings that failed. Here that is the
        ' Date.MinValue one, and its error text is not just the barcode. The other reading is
        ' still sent.
        Dim erros = SessoesPicagem.GetInstance().InserirLeituras({falha, ultima}.ToList())
        Assert.Equal("X2", Assert.Single(erros).BarCode)
        Assert.NotEqual("X2", erros(0).Erro)
        Recebeu("RegistarSessaoPicagemLeitura", "Barcode", "X3", "Estado", "OK", "SessaoPicagem", "S-9")
    End Sub

    <Fact>
    Public Sub Sessao_Ficha_CaixasJuntasAsCartas_Listas()
        ' Ficha reads four tables: the session, its boxes, its errors, and its consignment notes.
        Responder("getSessaoPicagem", Tabela("Sessao:String,Operador:String", {"S-9", "ana"}),
                  Tabela("Serie:String,Carta_Porte:Int32,Pacote:Int16", {"A", 1, 1S}, {"A", 1, 2S}, {"B", 1, 1S}),
                  Tabela("Tipo:String,Erro:String", {"T", "falta"}),
                  Tabela("Serie:String,Carta_Porte:Int32", {"A", 1}, {"B", 1}, {"A", 2}))
        Dim s = SessoesPicagem.GetInstance().Ficha("S-9")
        Assert.Equal("ana", s.Operador)
        Assert.Equal("falta", Assert.Single(s.Erros).Erro)
        ' Boxes attach to the note with the same Serie and Carta_Porte, and note order comes from
        ' the fourth table. So A1 gets 2 boxes, B1 gets 1 and A2 gets 0.
        Assert.Equal({2, 1, 0}, s.CartasPorte.Select(Function(c) c.Caixas.Count))
        Assert.Equal(2S, s.CartasPorte(0).Caixas(1).Pacote)
        ' An unknown session gives Nothing.
        Assert.Null(SessoesPicagem.GetInstance().Ficha("S-0"))

        Responder("getSessoesPicagemEmpresaAbertas", Tabela("Sessao:String,Empresa:String", {"S-9", "E1"}, {"S-8", "E2"}))
        ' The two-argument Lista reads open sessions and keeps only those of the given company, so
        ' E2's session is dropped.
        Assert.Equal("S-9", Assert.Single(SessoesPicagem.GetInstance().Lista("E1", "F1")).Sessao)
        Recebeu("getSessoesPicagemEmpresaAbertas", "Empresa", "E1", "Filial", "F1")
        Responder("getSessoesPicagem", Tabela("Sessao:String", {"S-9"}, {"S-8"}))
        ' The three-argument Lista sends an empty company and a missing day as Nothing.
        Assert.Equal(2, SessoesPicagem.GetInstance().Lista("", Nothing, "F1").Count)
        Recebeu("getSessoesPicagem", "Empresa", Nothing, "Dia", Nothing, "Filial", "F1")
        SessoesPicagem.GetInstance().Lista("E1", #2026-06-01#, "F1")
        Recebeu("getSessoesPicagem", "Empresa", "E1", "Dia", #2026-06-01#)
    End Sub

    <Fact>
    Public Sub Picagens_Inserir_SemCodigosEstruturados_ErrosEmLinhas()
        Responder("RegistarPicagensPDA", Tabela("BarCode:String,Erro:String", {"X1", "Desconhecido"}))
        ' A barcode beginning with "[)>06" is left out of the XML, and the returned rows become
        ' the error list.
        Dim erros = Picagens.GetInstance().Inserir({New Picagem With {.Barcode = "X1"}, New Picagem With {.Barcode = "[)>06ZZ"}}.ToList())
        Dim xml = CStr(Chamada("RegistarPicagensPDA").Valor("Picagens"))
        Assert.Contains("<Barcode>X1</Barcode>", xml)
        Assert.DoesNotContain("ZZ", xml)
        Assert.Equal("Desconhecido", Assert.Single(erros).Erro)
    End Sub

    <Fact>
    Public Sub Picagens_VerificarBarCode()
        Responder("VerificarBarCodePicagem", Tabela("BarCode:String", {"X1"}, {"X2"}))
        ' The result is the barcodes listed in the server's answer, in its order. The candidates
        ' go out as XML string elements, with the two dates as separate parameters.
        Assert.Equal({"X1", "X2"}, Picagens.GetInstance().VerificarBarCodePicagem({"X1", "X2", "X3"}.ToList(), #2026-06-01#, #2026-06-02#))
        Recebeu("VerificarBarCodePicagem", "DataInicio", #2026-06-01#, "DataFim", #2026-06-02#)
        Assert.Contains("<string>X3</string>", CStr(Chamada("VerificarBarCodePicagem").Valor("BarCodes")))
    End Sub
End Class
