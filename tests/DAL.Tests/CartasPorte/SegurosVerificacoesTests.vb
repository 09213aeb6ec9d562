Imports DAL
Imports Classes

''' <summary>Insurance of waybills, and the booking checks and warnings.</summary>
Public Class SegurosVerificacoesTests
    Inherits CartasPorteColunasBase

    ''' <summary>
    ''' An empty series in the first call and a zero waybill number in the manual call each stop the
    ''' request before any procedure runs. Only with both present does each method send its own
    ''' procedure. Every argument goes under its own parameter name.
    ''' </summary>
    <Fact>
    Public Sub AceitarCartaPorteSeguro_EValorManual_SoComSerieENumero()
        Cp().AceitarCartaPorteSeguro("ACE", "", 5, "op", 1D, "T", "D")
        Cp().AceitarCartaPorteSeguroValorManual("ACE", "A", 0, "op", 1D, 2D, "T", "D")
        ' Nothing is recorded for either guarded call, so the later expectations see only the
        ' valid calls.
        Assert.Empty(Procedimentos())
        Cp().AceitarCartaPorteSeguro("ACE", "A", 5, "op", 100D, "T1", "Vinho")
        Recebeu("AceitarCartaPorteSeguro", "Estado_Seguro", "ACE", "Serie", "A", "Carta_Porte", 5, "Operador", "op", "ValorSeguro", 100D,
                "Tipo_Mercadoria_Seguro", "T1", "Descricao_Mercadoria_Seguro", "Vinho")
        ' The manual variant sends two separate amounts: the insured value (100) as ValorSeguro
        ' and the amount to charge (80) as ValorSeguroCobrar.
        Cp().AceitarCartaPorteSeguroValorManual("REC", "B", 6, "op", 100D, 80D, "T2", "Loiça")
        Recebeu("AceitarCartaPorteSeguroValorManual", "Estado_Seguro", "REC", "Serie", "B", "Carta_Porte", 6, "Operador", "op", "ValorSeguro", 100D,
                "ValorSeguroCobrar", 80D, "Tipo_Mercadoria_Seguro", "T2", "Descricao_Mercadoria_Seguro", "Loiça")
    End Sub

    ''' <summary>
    ''' The first row fills every column. The second row carries only the series, so every other
    ''' column is null. Those nulls map to defaults: 0 for the number, Date.MinValue for the date,
    ''' False for the flag and Nothing for the ID.
    ''' </summary>
    <Fact>
    Public Sub Ver_Cartas_Porte_Seguro_NulosDaoOValorPorOmissao_ECodigoATOpcional()
        Dim g = Guid.NewGuid()
        Dim linha = {"ID", g, "Carta_Porte", 5, "Tipo_Destinatario", "EMP", "Total_Pacotes", 2S, "Valor_Mercadoria", 300D, "Seguro", True, "Data", #2024-05-06#,
                     "ServicoNome", "24 Horas", "CodigoAT", "AT1"}
        Responder("ver_Cartas_Porte_Seguro", Larga(ColunasCP, linha, {"Serie", "B"}))
        Dim l = Cp().Ver_Cartas_Porte_Seguro()
        ' The Guid column is read back as its string form.
        Assert.Equal(g.ToString(), l(0).ID)
        Assert.Equal(5, l(0).Carta_Porte)
        ' Only the first character of the stored code is kept, so "EMP" becomes 'E'.
        Assert.Equal("E"c, l(0).Tipo_Destinatario)
        Assert.Equal(CShort(2), l(0).Total_Pacotes)
        Assert.Equal(300D, l(0).Valor_Mercadoria)
        Assert.True(l(0).Seguro)
        ' The ServicoNome column fills NomeServico, so this property is not matched purely by
        ' name.
        Assert.Equal("24 Horas", l(0).NomeServico)
        Assert.Equal("AT1", l(0).CodigoAT)
        Assert.Equal({0, Date.MinValue, False}, New Object() {l(1).Carta_Porte, l(1).Data, l(1).Seguro})
        Assert.Null(l(1).ID)

        ' With the CodigoAT and CentroCustos columns absent from the result, reading still
        ' succeeds and CodigoAT stays Nothing.
        Responder("ver_Cartas_Porte_Seguro", Larga(ColunasCP.Except({"CodigoAT", "CentroCustos"}), {"Carta_Porte", 7}))
        Assert.Null(Assert.Single(Cp().Ver_Cartas_Porte_Seguro()).CodigoAT)
    End Sub

    ''' <summary>
    ''' A null sender city and a null goods value are accepted, and TipologiaCarga from the result
    ''' is exposed under another property name.
    ''' </summary>
    <Fact>
    Public Sub ver_Cartas_Porte_Seguro_Pendente_EmapeiaATipologiaDaCarga()
        Responder("ver_Cartas_Porte_Seguro_Pendente",
                  Linhas({"CartaPorte", "A5", "Data", #2024-05-06#, "Cliente", "c1", "CidadeRemetente", Nothing, "PaisRemetente", "PT", "CidadeDestinatario", "Porto",
                          "PaisDestinatario", "ES", "TipologiaCarga", "T1", "Descricao_Mercadoria_Seguro", "Vinho", "Valor_Mercadoria", Nothing}))
        Dim p = Assert.Single(Cp().ver_Cartas_Porte_Seguro_Pendente())
        Assert.Equal("A5", p.CartaPorte)
        Assert.Equal(#2024-05-06#, p.Data)
        Assert.Equal("T1", p.Tipo_Mercadoria_Seguro)
        Assert.Equal("ES", p.PaisDestinatario)
        ' A null Valor_Mercadoria reads as 0.
        Assert.Equal(0D, p.Valor_Mercadoria)
    End Sub

    ''' <summary>
    ''' Only entries with Selecionada set produce a call. Of waybills 5, 6 and 7, only 5 and 7 are
    ''' selected, so exactly two calls go out.
    ''' </summary>
    <Fact>
    Public Sub Registar_Seguro_UmaChamadaPorNotaSelecionada()
        Cp().Registar_Seguro(New List(Of CartaPorteSeguro) From {
            New CartaPorteSeguro With {.Carta_Porte = 5, .Serie = "A", .Interno = True, .Selecionada = True},
            New CartaPorteSeguro With {.Carta_Porte = 6, .Serie = "A"},
            New CartaPorteSeguro With {.Carta_Porte = 7, .Serie = "B", .Selecionada = True}})
        Assert.Equal(2, Procedimentos().Length)
        ' The first call carries Interno True from its entry. Entry 7 never set Interno, so its
        ' call sends False.
        Assert.Equal(Of Object)(True, Servidor.Chamadas(0).Valor("Interno"))
        Recebeu("Registar_Carta_Porte_Seguro", "Carta_Porte", 7, "Serie", "B", "Interno", False)
    End Sub

    ''' <summary>
    ''' Each check is true only when a row comes back for the arguments sent. Postal code 99501 with
    ''' US has a row. 10001 has none, so that check is False.
    ''' </summary>
    <Fact>
    Public Sub getSeZonaExtentidaUPS_getSePaisUE_VerdadeiroQuandoHaLinhas()
        Responder("getSeZonaExtentidaUPS", Tabela("CodigoPostalDestino:String,PaisDestino:String", {"99501", "US"}))
        Assert.True(Cp().getSeZonaExtentidaUPS("99501", "Anchorage", "US"))
        Assert.False(Cp().getSeZonaExtentidaUPS("10001", Nothing, "US"))
        ' The Nothing locality is sent as an empty string, not as a null.
        Recebeu("getSeZonaExtentidaUPS", "CodigoPostalDestino", "10001", "LocalidadeDestino", "", "PaisDestino", "US")
        Responder("getSePaisUE", Tabela("PaisDestino:String", {"PT"}))
        ' Lower-case "pt" still yields True against the "PT" row, while a Nothing country goes out
        ' as an empty string and yields False.
        Assert.True(Cp().getSePaisUE("pt"))
        Assert.False(Cp().getSePaisUE(Nothing))
        Recebeu("getSePaisUE", "PaisDestino", "")
    End Sub

    <Fact>
    Public Sub getSeServicoZona_NasDuasFormas_EFat()
        ' The same rows are given to three procedures, and Copy gives each one its own table.
        Dim zona = Tabela("Servico:String,PaisDestino:String,PaisRemetente:String", {"24H", "ES", "PT"})
        Responder("getSeServicoZonaXPTO", zona)
        Responder("getSeServicoZona", zona.Copy())
        Responder("getSeServicoZonaFat", zona.Copy())
        ' The three-argument form calls getSeServicoZonaXPTO and is true only for a matching
        ' service, destination and origin: ES matches, FR does not.
        Assert.True(Cp().getSeServicoZona("24H", "ES", "PT"))
        Assert.False(Cp().getSeServicoZona("24H", "FR", "PT"))
        Recebeu("getSeServicoZonaXPTO", "Servico", "24H", "PaisDestino", "FR", "PaisRemetente", "PT")
        ' Adding postal codes switches the call to the getSeServicoZona procedure. The Nothing
        ' destination code is sent as an empty string.
        Assert.True(Cp().getSeServicoZona("24H", "ES", "PT", "1000", Nothing))
        Recebeu("getSeServicoZona", "Servico", "24H", "CodigoPostalOrigem", "1000", "CodigoPostalDestino", "")
        ' The billing variant sends service, both countries and the destination code. 48H has no
        ' row, so it returns False.
        Assert.False(Cp().getSeServicoZonaFat("48H", "ES", "PT", "28001"))
        Recebeu("getSeServicoZonaFat", "Servico", "48H", "PaisDestino", "ES", "PaisRemetente", "PT", "CodigoPostalDestino", "28001")
    End Sub

    <Fact>
    Public Sub getCartasPorteAvisos_Extras_Redur()
        Responder("getCartasPorteAvisosExtras", Tabela("Extra:String", {"Aviso 1"}, {"Aviso 2"}))
        ' The Extra column of every returned row comes back in order. The Nothing origin postal
        ' code is sent as an empty string.
        Assert.Equal({"Aviso 1", "Aviso 2"}, Cp().getCartasPorteAvisosExtras("c1", "24H", Nothing, "", "PT", "4000", "Porto", "PT", "CX"))
        Recebeu("getCartasPorteAvisosExtras", "Cliente", "c1", "Servico", "24H", "CodigoPostalOrigem", "", "LocalidadeOrigem", "", "PaisOrigem", "PT",
                "CodigoPostalDestino", "4000", "LocalidadeDestino", "Porto", "PaisDestino", "PT", "TipoPacote", "CX")
        ' Only rows for the destination country count. PT yields "Ilhas", while ES yields an empty
        ' result and still sends the Nothing postal code as an empty string.
        Responder("getCartasPorteAvisosRedur", Tabela("Extra:String,PaisDestino:String", {"Ilhas", "PT"}))
        Assert.Equal({"Ilhas"}, Cp().getCartasPorteAvisosRedur("9000", "PT"))
        Assert.Empty(Cp().getCartasPorteAvisosRedur(Nothing, "ES"))
        Recebeu("getCartasPorteAvisosRedur", "CodigoPostalDestino", "", "PaisDestino", "ES")
    End Sub
End Class
