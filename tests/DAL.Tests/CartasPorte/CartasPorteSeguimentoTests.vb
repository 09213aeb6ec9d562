Imports Classes
Imports DAL

''' <summary>Waybills: follow-up screens, warehouse entries, notes to verify and remarks (dalCartas_Porte).</summary>
Public Class CartasPorteSeguimentoTests
    Inherits CartasPorteBase

    ''' <summary>
    ''' G is fixed so that packages can be keyed by its text, and G2 is random because it is only
    ''' compared with itself.
    ''' </summary>
    Private Shared ReadOnly Dal As dalCartas_Porte = dalCartas_Porte.GetInstance()
    Private Shared ReadOnly G As New Guid("0f8fad5b-d9cb-469f-a165-70867728950e"), G2 As Guid = Guid.NewGuid()
    Private Shared ReadOnly D1 As Date = #2026-03-02#, D2 As Date = #2026-03-09#

    ''' <summary>Three waybills of two customers: u1 has 7 (with an incident) and 8, u2 has 9.</summary>
    Private Shared Function TresCartas() As DataTable
        ' The three rows are u1 with waybill 7, which has an incident and billing-note fields 5, F
        ' and 1; u1 with waybill 8; and u2 with waybill 9 and branch LIS.
        Return Cartas({"Username", "u1", "Nome", "Ana", "ID", G, "Carta_Porte", 7, "Incidencia", True, "Total_Kgs", 2.5D, "Pri_NumDoc", 5, "Pri_Serie", "F", "Pri_Filial", "1"},
                      {"Username", "u1", "Nome", "Ana", "ID", G2, "Carta_Porte", 8, "Incidencia", False},
                      {"Username", "u2", "Filial", "LIS", "Carta_Porte", 9})
    End Function

    ''' <summary>
    ''' These are shared assertions. Customers are grouped by Username in first-seen order, waybills
    ''' keep row order, and a NULL Filial reads as "".
    ''' </summary>
    Private Shared Sub TresCartasEmDoisClientes(l As List(Of clsCliente_Cartas_Porte))
        Assert.Equal({"u1", "u2"}, l.Select(Function(c) c.Username))
        Assert.Equal({7, 8}, l(0).Cartas_Porte.Select(Function(c) c.Carta_Porte))
        Assert.Equal(2.5D, l(0).Cartas_Porte(0).Total_Kgs)
        Assert.Equal({"Ana", ""}, {l(0).Nome, l(0).Filial})
        Assert.Equal("LIS", l(1).Filial)
    End Sub

    <Fact>
    Public Sub VerCPSeguimentos_AgrupaPorClienteEJuntaOsPacotesPeloID()
        ' The second set keys packages by waybill ID as text. Both rows belong to G, that is,
        ' waybill 7, so waybill 8 gets none.
        Responder("ver_Cartas_Porte_Seguimento", TresCartas(), Tabela("ID:String,Id_Pacote:Int16,Peso:Decimal", {G.ToString(), 1S, 2D}, {G.ToString(), 2S, 3D}))
        ' Empty service and zone strings are sent as NULL, and the False date flag makes both
        ' dates NULL.
        Dim l = Dal.Ver_CP_Seguimentos("", False, D1, D2, "E1", True, "", False)
        Recebeu("ver_Cartas_Porte_Seguimento", "Servico", Nothing, "Data_Inicio", Nothing, "Data_Fim", Nothing, "Empresa", "E1", "EnviosUrgentes", True, "Zona", Nothing, "Incidencias", False)
        TresCartasEmDoisClientes(l)
        ' A customer is flagged when any of its waybills has an incident, so u1 is True because of
        ' waybill 7.
        Assert.True(l(0).Incidencia)
        Assert.False(l(1).Incidencia)
        ' TrackingURL and Zona are not filled by this method.
        Assert.Null(l(0).Cartas_Porte(0).TrackingURL)
        Assert.Null(l(0).Cartas_Porte(0).Zona)
        Assert.Equal({1S, 2S}, l(0).Cartas_Porte(0).Pacotes.Select(Function(p) p.Id_Pacote))
        Assert.Empty(l(0).Cartas_Porte(1).Pacotes)
        ' Not exactly two result sets: nothing is listed.
        Responder("ver_Cartas_Porte_Seguimento", TresCartas())
        ' With the flag True, the real dates are sent.
        Assert.Empty(Dal.Ver_CP_Seguimentos("", True, D1, D2, "E1", True, "", False))
        Recebeu("ver_Cartas_Porte_Seguimento", "Data_Inicio", D1, "Data_Fim", D2)
    End Sub

    <Fact>
    Public Sub VerCPSeguimentosReclamadas_JuntaOsPacotesPelaNotaDeLiquidacao()
        ' Packages are joined by billing note number, series and branch together. The row 5/F/2
        ' differs from waybill 7's 5/F/1 only in branch and is not attached.
        Responder("ver_Cartas_Porte_Seguimento_Reclamadas", TresCartas(),
                  Tabela("Nota_Liquidacao:Int32,Cod_Serie_Nota_Liq:String,Cod_Filial_Nota_Liq:String,Id_Pacote:Int16", {5, "F", "1", 4S}, {5, "F", "2", 6S}))
        ' This overload has no urgency, zone or incident arguments. The True flag sends the dates.
        Dim l = Dal.Ver_CP_SeguimentosReclamadas("", True, D1, D2, "E1")
        Recebeu("ver_Cartas_Porte_Seguimento_Reclamadas", "Servico", Nothing, "Data_Inicio", D1, "Data_Fim", D2, "Empresa", "E1")
        TresCartasEmDoisClientes(l)
        Assert.True(l(0).Incidencia)
        Assert.Null(l(0).Cartas_Porte(0).TrackingURL)
        ' Only package 4 is attached, because it matches all three billing-note fields.
        Assert.Equal(4S, Assert.Single(l(0).Cartas_Porte(0).Pacotes).Id_Pacote)
    End Sub

    <Fact>
    Public Sub ListaAbertas_EEsperaLevantamento_AgrupamPorCliente()
        Responder("ver_Cartas_Porte_Clientes_Abertas", TresCartas())
        ' With one result set, the open waybills are grouped like the follow-up list.
        TresCartasEmDoisClientes(Dal.ListaAbertas())
        Responder("ver_Cartas_Porte_Clientes_Abertas", TresCartas(), Vazia())
        ' Adding a second, empty result set gives an empty list.
        Assert.Empty(Dal.ListaAbertas())

        Responder("ver_Cartas_Porte_Cliente_EL", TresCartas())
        ' The empty service is sent as NULL.
        TresCartasEmDoisClientes(Dal.Ver_CP_Espera_Levantamento("E1", ""))
        Recebeu("ver_Cartas_Porte_Cliente_EL", "Empresa", "E1", "Servico", Nothing)
    End Sub

    <Fact>
    Public Sub VerCPSeguimentosCliente_AgrupaPorServico()
        ' Waybills are grouped by ServicoNome in first-seen order, so Normal gets 7 and 9 and
        ' Expresso gets 8. Packages are keyed by the waybill ID text in the Carta_Porte column.
        Responder("ver_Cartas_Porte_Seguimento_Cliente",
                  Cartas({"ID", G, "Carta_Porte", 7, "ServicoNome", "Normal", "Total_Kgs", 2.5D, "Incidencia", True},
                         {"ID", G2, "Carta_Porte", 8, "ServicoNome", "Expresso"}, {"Carta_Porte", 9, "ServicoNome", "Normal"}),
                  Tabela("Carta_Porte:String,Id_Pacote:Int16,Tipo_Pacote:String,Descricao:String,Peso:Decimal,Comprimento:Decimal,Largura:Decimal," &
                         "Altura:Decimal,Preco:Decimal,PesoV:Decimal,Carta_Porte_Ext:String,Estado:String", {G.ToString(), 1S, "CX", Nothing, 2D}))
        Dim l = Dal.Ver_CP_Seguimentos_Cliente("", False, D1, D2)
        ' An empty client is sent as NULL, and the False flag leaves the dates NULL.
        Recebeu("ver_Cartas_Porte_Seguimento_Cliente", "Cliente", Nothing, "Data_Inicio", Nothing)
        Assert.Equal({"Normal", "Expresso"}, l.Select(Function(s) s.Servico))
        ' Normal is flagged because waybill 7 has an incident; Expresso has none.
        Assert.Equal({True, False}, l.Select(Function(s) s.Incidencia))
        Assert.Equal({7, 9}, l(0).Cartas_Porte.Select(Function(c) c.Carta_Porte))
        Assert.Equal(2.5D, l(0).Cartas_Porte(0).Total_Kgs)
        Assert.Equal(2D, Assert.Single(l(0).Cartas_Porte(0).Pacotes).Peso)
        Assert.Empty(l(0).Cartas_Porte(1).Pacotes)
    End Sub

    ''' <summary>
    ''' The first and third result sets share this column layout.
    ''' </summary>
    Private Const Armazem As String = "Carta_Porte:Int32,Serie:String,CartaPorte:String,Servico:String,NomeRemetente:String,NomeDestinatario:String," &
        "CodigoPostalDestino:String,CidadeDestinatario:String,Total_Pacotes:Int16,Total_Kgs:Decimal,Tipo_Pacote:String,Data:DateTime,Estado:String," &
        "Operador:String,FilialDestino:String,Plataforma:String,Rota:String,Descricao:String,Estafeta:String"

    <Fact>
    Public Sub VerCPEntradaArmazem_JuntaOsEstadosDeCadaCarta()
        ' There are three sets: entries, their states, and further entries that are appended after
        ' the first ones. States are matched by number and series, and the state row for waybill 9
        ' has no entry and is dropped.
        Responder("Ver_CP_Entrada_Armazem", Tabela(Armazem, {7, "A", "A-7", "24H", Nothing, Nothing, Nothing, Nothing, 2S, 2.5D}, {8, "A", "A-8"}),
                  Tabela("Carta_Porte:Int32,Serie:String,Estado:String,Data:DateTime,Operador:String", {7, "A", "REC", D1, "op"}, {7, "A", "ARM", D2}, {9, "A", "REC"}),
                  Tabela(Armazem, {50, "B", "B-50"}))
        Dim l = Dal.Ver_CP_Entrada_Armazem("")
        Recebeu("Ver_CP_Entrada_Armazem", "Filial", Nothing)
        Assert.Equal({"A-7", "A-8", "B-50"}, l.Select(Function(e) e.CartaPorte))
        ' A NULL weight reads as 0.
        Assert.Equal({2.5D, 0D, 0D}, l.Select(Function(e) e.Total_Kgs))
        ' NULL text columns read as "" in this method.
        Assert.Equal({"", ""}, {l(0).NomeRemetente, l(1).Servico})
        Assert.Equal({"REC", "ARM"}, l(0).Estados.Select(Function(e) e.Estado))
        Assert.Equal(D1, l(0).Estados(0).Data)
        Assert.Empty(l(1).Estados)

        Responder("Ver_CP_Entrada_Armazem", Tabela(Armazem, {7, "A", "A-7", Nothing, Nothing, Nothing, Nothing, Nothing, 2S, 2.5D}))
        Dim x = Assert.Single(Dal.Ver_CP_Entrada_Armazem_XPTO())
        ' The XPTO variant keeps a NULL Servico as Nothing, unlike Ver_CP_Entrada_Armazem.
        Assert.Equal({"A-7", Nothing}, {x.CartaPorte, x.Servico})
        Assert.Equal(2S, x.Total_Pacotes)
    End Sub

    <Fact>
    Public Sub ListaEmFaltaVerificar_UmaCartaPorLinha()
        ' Each row yields one waybill without grouping, and a missing ID maps to Nothing.
        Responder("Ver_Cartas_Porte_Verificar_Empresa", Cartas({"ID", G, "Carta_Porte", 7, "Total", 9.5D}, {"Carta_Porte", 8}))
        Dim l = Dal.Lista_Em_Falta_Verificar(D1, D2, "E1")
        Recebeu("Ver_Cartas_Porte_Verificar_Empresa", "Data_Inicio", D1, "Data_Fim", D2, "Empresa", "E1")
        Assert.Equal({7, 8}, l.Select(Function(c) c.Carta_Porte))
        Assert.Equal({G.ToString(), Nothing}, l.Select(Function(c) c.ID))
        Assert.Equal(9.5D, l(0).Total)
    End Sub

    <Fact>
    Public Sub ListaEmFaltaVerificar2_AgrupaPorCliente()
        ' Rows are grouped by Cliente in first-seen order, so C1 collects A-7 and A-9 although
        ' C2's row lies between them.
        Responder("getCartasPortePorValidar", Tabela("Cliente:String,CartaPorte:String,Data:DateTime,TotalKgs:Decimal,TotalPacotes:Int16",
                                                     {"C1", "A-7", D1, 2.5D, 1S}, {"C2", "A-8", D1, 1D, 2S}, {"C1", "A-9", D2, 3D, 3S}))
        Dim l = Dal.Lista_Em_Falta_Verificar_2("E1", "LIS", D1)
        Recebeu("getCartasPortePorValidar", "Empresa", "E1", "Filial", "LIS", "Dia", D1)
        Assert.Equal({"C1", "C2"}, l.Select(Function(c) c.Cliente))
        Assert.Equal({"A-7", "A-9"}, l(0).CartasPorte.Select(Function(c) c.CartaPorte))
        Assert.Equal({2.5D, 3D}, l(0).CartasPorte.Select(Function(c) c.TotalKgs))
        Assert.Equal(3S, l(0).CartasPorte(1).TotalPacotes)
    End Sub

    <Fact>
    Public Sub AlterarObservacoes_EDoSeguimento()
        ' The ID text is parsed to a Guid, and the empty billing service is sent as NULL.
        Dal.AlterarObservacoes(G.ToString(), "obs", True, False, "", True, "op")
        Recebeu("AlterarCartaPorteObservacoesXPTO", "CartaPorte", G, "Observacoes", "obs", "ErroFaturacao", True, "AcompanhamentoManual", False,
                "ServicoFaturacao", Nothing, "EnvioUrgente", True, "Operador", "op")
        Dal.AlterarSeguimentoObservacoes(G.ToString(), "seg", False, True, False, "op")
        Recebeu("Alterar_CP_Seguimento_ObservacoesXPTO", "ID", G, "Seguimento_Observacoes", "seg", "Erro_Faturacao", False, "AcompanhamentoManual", True,
                "EnvioUrgente", False, "Operador", "op")
        ' Nothing remarks and a Nothing operator are sent as NULL.
        Dal.AlterarSeguimentoObservacoes(G.ToString(), Nothing, False, True, False, Nothing)
        Recebeu("Alterar_CP_Seguimento_ObservacoesXPTO", "Seguimento_Observacoes", Nothing, "Operador", Nothing)
        ' Text that is not a GUID makes Guid parsing throw FormatException.
        Assert.Throws(Of FormatException)(Sub() Dal.AlterarObservacoes("A-7", "obs", True, False, "", True, "op"))
        Dal.AlterarObservacoes(G.ToString(), Nothing, True, False, "", True, "op")
        Recebeu("AlterarCartaPorteObservacoesXPTO", "Observacoes", Nothing)
    End Sub
End Class
