Imports DAL

Public Class PaisesTests
    Inherits TesteServidor

    <Fact>
    Public Sub Inserir_Alterar_Eliminar_EnviamCadaCampo()
        ' Nome is an empty string and must reach the server as Nothing. The Boolean flags and
        ' Regra_Iva are sent unchanged.
        Dim pais As New Classes.clsPaises With {.Pais = "PT", .Nome = "", .Factura = True, .Guia = False, .Regra_Iva = "N", .UE = True}
        dalPaises.GetInstance().Inserir(pais)
        Recebeu("Inserir_Pais", "Pais", "PT", "Nome", Nothing, "Factura", True, "Guia", False, "Regra_Iva", "N", "UE", True)

        ' Alterar applies the same empty-to-Nothing rule even to Pais, the key.
        pais.Pais = "" : pais.Nome = "Portugal"
        dalPaises.GetInstance().Alterar(pais)
        Recebeu("Alterar_Pais", "Pais", Nothing, "Nome", "Portugal")

        dalPaises.GetInstance().Eliminar("ES")
        Recebeu("Eliminar_Pais", "Pais", "ES")
    End Sub

    ''' <summary>
    ''' The Angola row has UE null, which Lista is expected to read as False.
    ''' </summary>
    Private Shared Function Paises() As DataTable
        Return Tabela("Pais:String,Nome:String,Factura:Boolean,Guia:Boolean,Regra_Iva:String,UE:Boolean",
                      {"PT", "Portugal", True, False, "N", True}, {"AO", "Angola", False, True, "E", Nothing})
    End Function

    <Fact>
    Public Sub Lista_MapeiaEGuardaEmCacheTrintaMinutos()
        Responder("ver_paises", Paises())
        ' A fresh instance instead of GetInstance, so the cache checked below starts empty.
        Dim dal As New dalPaises()
        Dim lista = dal.Lista()
        Assert.Equal(2, lista.Count)
        Assert.Equal("Portugal", lista(0).Nome)
        Assert.True(lista(0).UE)
        Assert.True(lista(1).Guia)
        Assert.False(lista(1).UE)

        ' A second, empty reply is registered. Lista on the same instance must still return the
        ' first two rows, and only one procedure call may be recorded, so the second read came
        ' from the cache.
        Responder("ver_paises", Tabela("Pais:String,Nome:String,Factura:Boolean,Guia:Boolean,Regra_Iva:String,UE:Boolean"))
        Assert.Equal(2, dal.Lista().Count)
        Assert.Single(Procedimentos())
    End Sub

    <Fact>
    Public Sub ListaUE_Ficha_DisponiveisServico()
        Responder("getPaisesUE", Paises())
        ' ListaUE keeps every row it receives, including Angola, whose UE is null.
        Assert.Equal({"PT", "AO"}, New dalPaises().ListaUE().Select(Function(p) p.Pais))

        Responder("ver_Pais", Paises())
        ' A lowercase code is expected to find the uppercase row. A code absent from the reply
        ' gives Nothing.
        Dim ficha = dalPaises.GetInstance().Ficha("ao")
        Assert.Equal("Angola", ficha.Nome)
        Assert.Equal("E", ficha.Regra_Iva)
        Assert.Null(dalPaises.GetInstance().Ficha("FR"))

        Responder("getPaisServicoDisponiveis", Tabela("Pais:String,Nome:String,Servico:String", {"PT", "Portugal", "24H"}, {"ES", "Espanha", "48H"}))
        ' The reply holds rows for both 24H and 48H, but only the 48H row is expected back.
        ' Servico and Tipo are still sent to the procedure.
        Dim disponiveis = dalPaises.GetInstance().DisponiveisServico("48H", "E")
        Assert.Equal("Espanha", Assert.Single(disponiveis).Nome)
        Recebeu("getPaisServicoDisponiveis", "Servico", "48H", "Tipo", "E")
    End Sub

    <Fact>
    Public Sub Servicos_E_Estados()
        Responder("ver_pais_servicos", Tabela("Pais:String,Servico:String", {"PT", "24H"}, {"PT", "48H"}))
        ' Servicos returns the raw DataTable rather than mapped objects.
        Assert.Equal(2, dalPaises.GetInstance().Servicos("PT").Rows.Count)
        ' An empty country code is sent as Nothing.
        dalPaises.GetInstance().Servicos("")
        Recebeu("ver_pais_servicos", "Pais", Nothing)

        Responder("getPaisEstados", Tabela("Pais:String,Estado:String,Nome:String", {"US", "CA", "California"}, {"BR", "SP", "Sao Paulo"}))
        ' The reply has states for two countries, and only the US one is expected for "US".
        Assert.Equal("California", Assert.Single(dalPaises.GetInstance().Estados("US")).Nome)
        Responder("getPaisesEstados", Tabela("Pais:String,Estado:String", {"US", "CA"}, {"BR", "SP"}))
        ' Estados with no argument uses getPaisesEstados and returns every state in reply order.
        Assert.Equal({"CA", "SP"}, dalPaises.GetInstance().Estados().Select(Function(e) e.Estado))
    End Sub

    <Fact>
    Public Sub TiposPagamentoUPS_HerdadoPorCadaClasse()
        Responder("getTiposPagamentoUPS", Tabela("Codigo:String,Descricao:String", {"01", "Remetente"}, {"02", "Destinatario"}))
        ' Called on a dalPaises instance, and exactly one procedure call, getTiposPagamentoUPS,
        ' must be recorded.
        Assert.Equal({"01", "02"}, New dalPaises().getTiposPagamentoUPS().Select(Function(t) t.Codigo))
        Assert.Equal({"getTiposPagamentoUPS"}, Procedimentos())
    End Sub

    <Fact>
    Public Sub Feriados_Lista()
        Responder("getFeriados", Tabela("Data:DateTime,Descricao:String", {#2026-12-25#, "Natal"}))
        ' The holiday list needs exactly one getFeriados call.
        Assert.Equal("Natal", Assert.Single(Feriados.GetInstance().Lista()).Descricao)
        Assert.Equal({"getFeriados"}, Procedimentos())
    End Sub
End Class
