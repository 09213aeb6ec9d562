Imports Classes
Imports DAL

Public Class RoutingTests
    Inherits TesteServidor

    Private Shared ReadOnly G1 As New Guid("11111111-1111-1111-1111-111111111111")
    Private Shared ReadOnly G2 As New Guid("22222222-2222-2222-2222-222222222222")

    ''' <summary>
    ''' Helper for a tracking object with a fixed event time and IsDeleted True. The booking
    ''' defaults to B1.
    ''' </summary>
    Private Shared Function Objeto(id As String, Optional booking As String = "B1") As TransportaObjectTracking
        Return New TransportaObjectTracking With {.ObjectIdentifier = id, .BookingNumber = booking, .EventOn = #2026-05-01 12:00:00#, .IsDeleted = True}
    End Function

    ''' <summary>
    ''' Helper for a Portuguese routing row with a 17:30 pickup cut-off.
    ''' </summary>
    Private Shared Function Rota(cp As String) As TransportaRouting
        Return New TransportaRouting With {.Pais = "PT", .CodigoPostal = cp, .PickupCutOff = #2026-05-01 17:30:00#}
    End Function

    <Fact>
    Public Sub InserirObjectos_FiltradosELimpos()
        ' Of the five objects, only AB-12/3 and EF 5 are sent. The all-digit identifiers and the
        ' one with the long numeric booking are dropped, AB-12/3 loses its dash and slash, and the
        ' space in EF 5 stays. Each kept object goes in its own call, as a one-row table.
        Routing.GetInstance().Inserir({Objeto("AB-12/3"), Objeto("70212345"), Objeto("1234567890123456"),
                                       Objeto("CD4", "5600073388000011961"), Objeto("EF 5")}.ToList())
        ' Each call carries one table parameter whose columns are positional: Column2 is the
        ' identifier, Column5 the event time and Column10 the deleted flag.
        Dim linhas = Servidor.Chamadas.Select(Function(c) c.Parametros.Single().Linhas).ToList()
        Assert.Equal({"InserirTransportaObjectTracking", "InserirTransportaObjectTracking"}, Procedimentos())
        Assert.Equal({"AB123", "EF 5"}, linhas.Select(Function(t) t.Rows.Cast(Of DataRow).Single()("Column2")))
        Assert.Equal(#2026-05-01 12:00:00#, linhas(0).Rows(0)("Column5"))
        Assert.Equal(True, linhas(0).Rows(0)("Column10"))

        Servidor.Limpar()
        ' An empty list makes no call.
        Routing.GetInstance().Inserir(New List(Of TransportaObjectTracking))
        Assert.Empty(Procedimentos())
    End Sub

    <Fact>
    Public Sub InserirRouting_LotesDe2001Linhas()
        Routing.GetInstance().Inserir({Rota("1000-001"), Rota("4000-002")}.ToList())
        Dim linhas = Chamada("InserirTransportaRouting").Parametros.Single().Linhas
        ' Column3 holds the postal code, in input order.
        Assert.Equal({"1000-001", "4000-002"}, linhas.Rows.Cast(Of DataRow).Select(Function(r) r("Column3")))
        ' Only the time of day of PickupCutOff is sent, as a TimeSpan.
        Assert.Equal(New TimeSpan(17, 30, 0), linhas.Rows(0)("Column8"))

        Servidor.Limpar()
        Routing.GetInstance().Inserir(Enumerable.Range(0, 2002).Select(Function(i) Rota(CStr(i))).ToList())
        ' Rows are sent in batches of at most 2001, so 2002 rows make two calls, of 2001 and 1
        ' rows.
        Assert.Equal({2001, 1}, Servidor.Chamadas.Select(Function(c) c.Parametros.Single().Linhas.Rows.Count))
        ' An empty list adds no third call.
        Routing.GetInstance().Inserir(New List(Of TransportaRouting))
        Assert.Equal(2, Procedimentos().Length)
    End Sub

    <Fact>
    Public Sub ListasDeAtualizacao()
        Responder("getListaAtualizacaoRouting", Tabela("Pais:String,CodigoPostal:String,PickupCutOff:DateTime,IsDeleted:Boolean",
                                                       {"PT", "1000-001", #2026-05-01 17:30:00#, True}))
        ' The routing update list maps each row to an object and sends the given date as Data.
        Dim r = Assert.Single(Routing.GetInstance().ListaAtualizacaoRouting(#2026-05-01#))
        Assert.Equal("1000-001", r.CodigoPostal)
        Assert.Equal(#2026-05-01 17:30:00#, r.PickupCutOff)
        Assert.True(r.IsDeleted)
        Recebeu("getListaAtualizacaoRouting", "Data", #2026-05-01#)

        Responder("getListaAtualizacaoEnvialiaAgencias", Tabela("Agencia:String,Nome:String", {"A1", "Vigo"}, {"A2", "Lugo"}))
        Assert.Equal({"Vigo", "Lugo"}, Routing.GetInstance().ListaAtualizacaoEnvialiaAgencias(#2026-05-02#).Select(Function(a) a.Nome))
        Recebeu("getListaAtualizacaoEnvialiaAgencias", "Data", #2026-05-02#)
        Responder("getListaAtualizacaoEnvialiaCodigosPostaisAgencias", Tabela("Codigo_Postal:String,Agencia:String", {"36201", "A1"}))
        Assert.Equal("36201", Assert.Single(Routing.GetInstance().ListaAtualizacaoEnvialiaCodigosPostaisAgencias(#2026-05-03#)).Codigo_Postal)
        Recebeu("getListaAtualizacaoEnvialiaCodigosPostaisAgencias", "Data", #2026-05-03#)
    End Sub

    <Fact>
    Public Sub PODs_E_DACs_LerEApagarNumXml()
        Responder("getGoExpressPODs", Tabela("ID:Guid", {G1}, {G2}))
        ' The POD keys read are sent back for deletion as one XML string, in read order, under a
        ' PODS root.
        Routing.GetInstance().deletePods(Routing.GetInstance().getPODs().Select(Function(p) p.ID).ToList())
        Recebeu("deleteGoExpressPODs", "PODs", $"<PODS><ID>{G1}</ID><ID>{G2}</ID></PODS>")

        Responder("getGoExpressDACs", Tabela("ID:Guid", {G2}))
        ' DACs use the same pattern as the PODs, with a DACS root.
        DACs.GetInstance().deleteDACs(DACs.GetInstance().getDACs().Select(Function(d) d.ID).ToList())
        Recebeu("deleteGoExpressDACs", "DACs", $"<DACS><ID>{G2}</ID></DACS>")
    End Sub
End Class
