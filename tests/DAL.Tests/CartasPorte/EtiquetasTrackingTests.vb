Imports DAL
Imports Classes

''' <summary>Labels and guides; tracking for customers and their notifications.</summary>
Public Class EtiquetasTrackingTests
    Inherits CartasPorteColunasBase

    ''' <summary>
    ''' G1 and G2 are new on each run and serve as the waybill IDs in the label and notification
    ''' checks.
    ''' </summary>
    Private Shared ReadOnly G1 As Guid = Guid.NewGuid(), G2 As Guid = Guid.NewGuid()

    <Fact>
    Public Sub Carta_Porte_Etiqueta_ID_Resumo_NasSuasFormas()
        ' Each name variant gets the same two-row table, one row for waybill 5 with package 1 and
        ' one for waybill 6 with package 2.
        For Each p In {"", "_Cliente", "_ID", "_ID_Cliente", "_Resumo", "_Resumo_2"}
            Responder("ver_Carta_Porte_Etiqueta" & p, Tabela("Carta_Porte:Int32,Pacote:Int16", {5, 1S}, {6, 2S}))
        Next
        ' Asking for waybill 5 is expected to yield only its row, with Pacote still typed as
        ' Short.
        Assert.Equal(CShort(1), Assert.Single(Cp().Carta_Porte_Etiqueta(5, "A").Rows)("Pacote"))
        Recebeu("ver_Carta_Porte_Etiqueta", "Carta_Porte", 5, "Serie", "A")
        ' The client overload puts the client code first and is expected to yield only the row for
        ' waybill 6.
        Assert.Single(Cp().Carta_Porte_Etiqueta("c1", 6, "A").Rows)
        Recebeu("ver_Carta_Porte_Etiqueta_Cliente", "Cliente", "c1", "Carta_Porte", 6, "Serie", "A")

        ' The ID overloads take the Guid as text, but the parameter is expected as a Guid; neither
        ' row is dropped here.
        Assert.Equal(2, Cp().Carta_Porte_Etiqueta_ID(G1.ToString()).Rows.Count)
        Recebeu("ver_Carta_Porte_Etiqueta_ID", "ID", G1)
        ' The method takes the client before the ID, while the expected parameters list ID before
        ' Cliente.
        Cp().Carta_Porte_Etiqueta_ID("c1", G2.ToString())
        Recebeu("ver_Carta_Porte_Etiqueta_ID_Cliente", "ID", G2, "Cliente", "c1")
        Assert.Equal(CShort(2), Cp().Carta_Porte_Etiqueta_Resumo(G1.ToString()).Rows(1)("Pacote"))
        Recebeu("ver_Carta_Porte_Etiqueta_Resumo", "ID", G1)
        ' The number-and-series form joins series then number, so 123 and "A" go out as "A123" to
        ' the _2 variant.
        Cp().Carta_Porte_Etiqueta_Resumo(123, "A")
        Recebeu("ver_Carta_Porte_Etiqueta_Resumo_2", "CartaPorte", "A123")
    End Sub

    ''' <summary>
    ''' Builds a label whose text follows from the package number (package 2 gives "ZPL2"), with an
    ''' empty external number unless one is given.
    ''' </summary>
    Private Shared Function Etiqueta(pacote As Short, Optional ext As String = "") As clsEtiqueta
        Return New clsEtiqueta With {.Carta_Porte = G1, .Pacote = pacote, .Etiqueta = "ZPL" & pacote, .Carta_Porte_Ext = ext, .Tipo = "UPS"}
    End Function

    <Fact>
    Public Sub Inserir_Etiquetas_UmaChamadaPorEtiqueta()
        ' Two labels give two calls, and in the second the empty external number is expected as
        ' Nothing, under Carta_Porte_ID for the Guid.
        Cp().Inserir_Etiquetas(New List(Of clsEtiqueta) From {Etiqueta(1, "1Z1"), Etiqueta(2)})
        Assert.Equal(2, Procedimentos().Length)
        Assert.Equal(Of Object)(1S, Servidor.Chamadas(0).Valor("Pacote"))
        Assert.Equal(Of Object)("1Z1", Servidor.Chamadas(0).Valor("Carta_Porte_Ext"))
        Recebeu("Inserir_Carta_Porte_Etiqueta_2", "Carta_Porte_ID", G1, "Pacote", 2S, "Etiqueta", "ZPL2", "Carta_Porte_Ext", Nothing, "Tipo", "UPS")
    End Sub

    <Fact>
    Public Sub Inserir_Etiquetas_UmaFalhaParaOLoteSemEnviarAsSeguintes()
        ' With the second call made to fail, only two procedures are expected in all, so the third
        ' label is never sent.
        FalharChamada("Inserir_Carta_Porte_Etiqueta_2", 2, Sub() Cp().Inserir_Etiquetas(New List(Of clsEtiqueta) From {Etiqueta(1), Etiqueta(2), Etiqueta(3)}))
        Assert.Equal(2, Procedimentos().Length)
    End Sub

    <Fact>
    Public Sub Ver_Cartas_Porte_Guia_Numero_CP_Abertas_Espera_Guias()
        ' An empty list returns Nothing without calling the database.
        Assert.Null(Cp().Ver_Cartas_Porte_Guia(New List(Of String)))
        Assert.Empty(Procedimentos())
        Responder("Ver_Cartas_Porte_Guia", Tabela("Guia:String", {"G1"}, {"G2"}))
        Assert.Equal(2, Cp().Ver_Cartas_Porte_Guia(New List(Of String) From {"i1", "i2"}).Rows.Count)
        Recebeu("Ver_Cartas_Porte_Guia", "CartasPorte", "<CartasPorte><CartaPorte>i1</CartaPorte><CartaPorte>i2</CartaPorte></CartasPorte>")

        ' Before any response is registered for ver_numero_cp_abertas, the count is expected to be
        ' 0.
        Assert.Equal(0, Cp().Numero_CP_Abertas("c1"))
        Responder("ver_numero_cp_abertas", Tabela("N:Int32", {7}))
        Assert.Equal(7, Cp().Numero_CP_Abertas("c1"))
        Recebeu("ver_numero_cp_abertas", "Cliente", "c1")

        Assert.Equal(0, Cp().Numero_CP_Espera_Guias())
        ' The count of waybills waiting for guides is read from this procedure and takes no
        ' parameters.
        Responder("Ver_Cartas_Porte_DACs_Registadas_Carta", Tabela("N:Int32", {4}))
        Assert.Equal(4, Cp().Numero_CP_Espera_Guias())
    End Sub

    Private Shared Function Estados() As DataTable
        Return Tabela("Carta_Porte:Int32,Serie:String,Estado:String,Data:DateTime", {5, "A", "ENT", #2024-05-06 10:30#})
    End Function

    <Fact>
    Public Sub Tracking_PorClienteReferenciaAWBCodigoPostal()
        For Each p In {"TrackingClienteReferencia", "TrackingClienteAWB", "TrackingAWBCodigoPostal", "TrackingAWB", "TrackingAWBReferencia"}
            Responder(p, Estados())
        Next
        Assert.Equal(5, Assert.Single(Cp().TrackingClienteReferencia("c1", "R1")).Carta_Porte)
        Recebeu("TrackingClienteReferencia", "Cliente", "c1", "Referencia", "R1")
        Assert.Equal(#2024-05-06 10:30#, Cp().TrackingClienteAWB("c1", "A5")(0).Data)
        Recebeu("TrackingClienteAWB", "Cliente", "c1", "AWB", "A5")
        Assert.Equal("ENT", Cp().TrackingAWBCodigoPostal("A5", "1000-001")(0).Estado)
        Recebeu("TrackingAWBCodigoPostal", "AWB", "A5", "CodigoPostal", "1000-001")
        Assert.Equal("A", Cp().TrackingAWB("A5")(0).Serie)
        Recebeu("TrackingAWB", "AWB", "A5")
        Assert.Single(Cp().TrackingAWBReferencia("A5", "R1"))
        Recebeu("TrackingAWBReferencia", "AWB", "A5", "Referencia", "R1")
    End Sub

    <Fact>
    Public Sub TrackingAWB_CabecalhoComEstados_OuNothing()
        ' TrackingAWB2 answers with two tables: a header with the waybill and the status rows that
        ' belong to it.
        Responder("TrackingAWB2", Tabela("CartaPorte:String", {"A5"}), Estados())
        Dim t = Cp().TrackingAWB("A5", "", Nothing, "c1")
        ' An empty postal code and a Nothing reference are both expected as Nothing.
        Recebeu("TrackingAWB2", "CP", "A5", "CodigoPostal", Nothing, "Referencia", Nothing, "Cliente", "c1")
        Assert.Equal("ENT", Assert.Single(t.Estados).Estado)
        Assert.Equal("A5", t.CartaPorte)
        Responder("TrackingAWB2", Tabela("CartaPorte:String"), Estados())
        ' With an empty header table the result is Nothing, even though the status table still has
        ' a row.
        Assert.Null(Cp().TrackingAWB("A5", "", "", ""))
    End Sub

    <Fact>
    Public Sub ReferenciasEEstadosDeCartas()
        Responder("getClienteReferenciaCartasPorte", Tabela("Referencia:String,CartaPorte:String", {"R1", "A5"}, {"R2", "A6"}))
        Assert.Equal("A6", Cp().getClienteReferenciaCartasPorte("c1", New List(Of String) From {"R1", "R2"})(1).CartaPorte)
        Recebeu("getClienteReferenciaCartasPorte", "Cliente", "c1", "Referencias", "<REFERENCIAS><REFERENCIA>R1</REFERENCIA><REFERENCIA>R2</REFERENCIA></REFERENCIAS>")

        Assert.Null(Cp().verificaCartasPorteEstado(New List(Of String)))
        Assert.Null(Cp().verificaCartasPorteEstado(Nothing))
        ' Neither an empty list nor Nothing makes a call, so the only recorded procedure is the
        ' earlier reference lookup.
        Assert.Single(Procedimentos())
        Responder("verificaCartasPorteEstado", Tabela("CartaPorte:String,Estado:String", {"A5", "ENT"}))
        Assert.Equal("ENT", Assert.Single(Cp().verificaCartasPorteEstado(New List(Of String) From {"A5", "A6"})).Estado)
        Recebeu("verificaCartasPorteEstado", "Cartas_Porte", "<CARTAS_PORTE><CARTA_PORTE>A5</CARTA_PORTE><CARTA_PORTE>A6</CARTA_PORTE></CARTAS_PORTE>")
        Cp().getClienteReferenciaCartasPorte("c1", New List(Of String) From {"R&D <3>"})
        ' Parsing the sent XML gives back "R&D <3>" intact, so the reference text is escaped
        ' rather than pasted in raw.
        Assert.Equal("R&D <3>", System.Xml.Linq.XElement.Parse(CStr(Chamada("getClienteReferenciaCartasPorte").Valor("Referencias"))).Value)
    End Sub

    <Fact>
    Public Sub Notificacoes_ListaPorNotificar_RegistarNotificacao()
        Responder("getCartasPortePorNotificarCliente", Tabela("ID:Guid", {G1}, {G2}))
        ' The IDs come back in row order.
        Assert.Equal({G1, G2}, Cp().ListaPorNotificar("c1").Select(Function(n) n.ID))
        Recebeu("getCartasPortePorNotificarCliente", "Cliente", "c1")

        Cp().RegistarNotificacao(New List(Of Guid))
        Cp().RegistarNotificacao(Nothing)
        ' An empty list and Nothing are both skipped, leaving only the earlier listing call
        ' recorded.
        Assert.Single(Procedimentos())
        Cp().RegistarNotificacao(New List(Of Guid) From {G1, G2})
        ' Each Guid appears in its default string form, one Carta_Porte element each, in list
        ' order.
        Recebeu("RegistarNotificacaoCartasPorte", "Cartas_Porte", $"<Cartas_Porte><Carta_Porte>{G1}</Carta_Porte><Carta_Porte>{G2}</Carta_Porte></Cartas_Porte>")
    End Sub

    <Fact>
    Public Sub ListaAtualizacao_Estados_DACs_PODs()
        Dim dia = #2024-05-06 10:30#
        Responder("getListaAtualizacaoEstados", Estados())
        ' Each of the three update lists sends a client code and the date it lists changes from.
        Assert.Equal("ENT", Assert.Single(Cp().ListaAtualizacaoEstados("c1", dia)).Estado)
        Recebeu("getListaAtualizacaoEstados", "Cliente", "c1", "Data", dia)
        Responder("getListaAtualizacaoDACs", Tabela("CartaPorte:String,URL:String", {"A5", "u1"}, {"A6", "u2"}))
        Assert.Equal("u2", Cp().ListaAtualizacaoDACs("c2", dia)(1).URL)
        Recebeu("getListaAtualizacaoDACs", "Cliente", "c2", "Data", dia)
        Responder("getListaAtualizacaoPODs", Tabela("CartaPorte:String,URL:String", {"A5", "u1"}))
        Assert.Equal("A5", Assert.Single(Cp().ListaAtualizacaoPODs("c3", dia)).CartaPorte)
        Recebeu("getListaAtualizacaoPODs", "Cliente", "c3", "Data", dia)
    End Sub
End Class
