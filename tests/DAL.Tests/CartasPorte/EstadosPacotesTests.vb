Imports System.Data.SqlClient
Imports Classes
Imports DAL

''' <summary>A waybill's status history (dalCP_Estados) and packages (dalCP_Pacotes).</summary>
Public Class EstadosPacotesTests
    Inherits TesteServidor

    ''' <summary>
    ''' D2 falls on the day after D1, so the two status rows differ by date and by position, and a
    ''' lookup of ENT at D1 finds nothing.
    ''' </summary>
    Private Shared ReadOnly D1 As Date = #2026-03-02 10:30:00#, D2 As Date = #2026-03-03 08:00:00#

    ''' <summary>
    ''' Inserts, changes and deletes one status, checking how each field of the object becomes a
    ''' procedure parameter.
    ''' </summary>
    <Fact>
    Public Sub Estados_InserirAlterarEliminar()
        ' Observacoes starts empty, and the expected Inserir call carries Nothing for observacoes,
        ' while Serie "A" passes unchanged.
        Dim e As New clsCP_Estados With {.Carta_Porte = 7, .Serie = "A", .Estado = "ENT", .Observacoes = "", .Data = D1}
        dalCP_Estados.GetInstance().Inserir(e)
        Recebeu("Inserir_CP_Estado", "Carta_Porte", 7, "Serie", "A", "Estado", "ENT", "observacoes", Nothing, "data", D1)
        ' Setting a note and clearing the series checks the same rule from the other side on
        ' Alterar: "ok" is sent as it is, and the empty Serie becomes Nothing.
        e.Observacoes = "ok" : e.Serie = ""
        dalCP_Estados.GetInstance().Alterar(e)
        Recebeu("Alterar_CP_Estado", "Carta_Porte", 7, "Serie", Nothing, "Estado", "ENT", "observacoes", "ok", "data", D1)
        ' Eliminar takes the key fields and an operator instead of the object, so its expected
        ' parameters have no observacoes.
        dalCP_Estados.GetInstance().Eliminar(7, "A", "ENT", D1, "op")
        Recebeu("Eliminar_CP_Estado", "Carta_Porte", 7, "Serie", "A", "Estado", "ENT", "data", D1, "Operador", "op")
    End Sub

    ''' <summary>
    ''' Holds two rows for waybill 7 series A, REC at D1 with platform, operator and note filled and
    ''' ENT at D2 with those left null, plus a sparse row for waybill 8 that shows whether each
    ''' lookup keeps or drops other waybills.
    ''' </summary>
    Private Shared Function Estados() As DataTable
        Return Tabela("Carta_Porte:Int32,Serie:String,Estado:String,Plataforma:String,data:DateTime,Operador:String,observacoes:String",
                      {7, "A", "REC", "LIS", D1, "op", "x"}, {7, "A", "ENT", Nothing, D2, Nothing, Nothing}, {8, "A", "REC"})
    End Function

    <Fact>
    Public Sub Estados_ListaTrackingEFicha()
        Responder("ver_Carta_Porte_Estados", Estados())
        ' Lista is expected to return only the two rows of waybill 7, in table order.
        Dim l = dalCP_Estados.GetInstance().Lista(7, "A")
        Recebeu("ver_Carta_Porte_Estados", "Carta_Porte", 7, "Serie", "A")
        Assert.Equal({"REC", "ENT"}, l.Select(Function(x) x.Estado))
        Assert.Equal({D1, D2}, l.Select(Function(x) x.Data))
        Assert.Equal({"LIS", "op"}, {l(0).Plataforma, l(0).Operador})

        Responder("ver_Carta_Porte_Estados_Validacao", Estados())
        l = dalCP_Estados.GetInstance().Tracking(7, "A", "V1")
        Recebeu("ver_Carta_Porte_Estados_Validacao", "Carta_Porte", 7, "Serie", "A", "Validacao", "V1")
        ' A null note comes back as Nothing, not as an empty string.
        Assert.Equal({"x", Nothing}, l.Select(Function(x) x.Observacoes))
        Assert.Equal(D2, l(1).Data)

        Responder("ver_Carta_Porte_Estados_Cliente", Estados())
        ' The client overload takes the waybill as one combined text plus a client code, and is
        ' expected to keep all three rows, waybill 8 included.
        l = dalCP_Estados.GetInstance().Tracking("A-7", "C1")
        Recebeu("ver_Carta_Porte_Estados_Cliente", "Cliente", "C1", "CartaPorte", "A-7")
        Assert.Equal({7, 7, 8}, l.Select(Function(x) x.Carta_Porte))

        Responder("ver_CP_Estado", Estados())
        Dim f = dalCP_Estados.GetInstance().Ficha(7, "A", "ENT", D2)
        Recebeu("ver_CP_Estado", "Carta_Porte", 7, "Serie", "A", "Estado", "ENT", "data", D2)
        Assert.Equal({"ENT", Nothing}, {f.Estado, f.Observacoes})
        Assert.Equal(D2, f.Data)
        ' No row has ENT at D1, so Ficha returns Nothing instead of a record.
        Assert.Null(dalCP_Estados.GetInstance().Ficha(7, "A", "ENT", D1))
    End Sub

    <Fact>
    Public Sub Estados_PorNotificar_RegistarNotificacao_PorID()
        Responder("getEstadosPorNotificarCliente", Tabela("Cliente:String,ID:Int64", {"C1", 5L}, {"C2", 6L}))
        Assert.Equal(5L, Assert.Single(dalCP_Estados.GetInstance().ListaPorNotificar("C1")).ID)
        Recebeu("getEstadosPorNotificarCliente", "Cliente", "C1")

        ' The IDs go to the procedure as one XML parameter, with one Estado element per ID in list
        ' order.
        dalCP_Estados.GetInstance().RegistarNotificacao(New List(Of Long) From {5, 9})
        Recebeu("RegistarNotificacaoEstado", "Estados", "<Estados><Estado>5</Estado><Estado>9</Estado></Estados>")
        Servidor.Limpar()
        ' Once the recorded calls are cleared, neither an empty list nor Nothing is expected to
        ' reach any procedure.
        dalCP_Estados.GetInstance().RegistarNotificacao(New List(Of Long))
        dalCP_Estados.GetInstance().RegistarNotificacao(Nothing)
        Assert.Empty(Procedimentos())

        Dim g = Guid.NewGuid()
        Responder("ver_Carta_Porte_Estados_ID", Tabela("ID:Guid,Estado:String", {g, "REC"}, {g, "ENT"}, {Guid.Empty, "X"}))
        ' The ID arrives as text but is expected to be sent as a Guid; the two rows sharing g are
        ' counted and the Guid.Empty row is not.
        Assert.Equal(2, dalCP_Estados.GetInstance().Ver_Estados_ID(g.ToString()).Rows.Count)
        Recebeu("ver_Carta_Porte_Estados_ID", "ID", g)
    End Sub

    Private Shared Function Pacote() As clsCP_Pacotes
        Return New clsCP_Pacotes With {.Carta_Porte = 7, .Serie = "A", .Id_Pacote = 1, .Tipo_Pacote = "", .Descricao = "Caixa", .Peso = 2D, .Altura = 40D, .PesoV = 4.8D}
    End Function

    <Fact>
    Public Sub Pacotes_InserirEEliminarNaTransacaoDoChamador()
        ' All three package calls share the caller's connection and transaction, and the recorded
        ' order must match the call order.
        Using cnn As New SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using tr = cnn.BeginTransaction()
                dalCP_Pacotes.GetInstance().Eliminar(7, "A", cnn, tr)
                dalCP_Pacotes.GetInstance().Inserir(Pacote(), cnn, tr)
                ' This overload takes the transaction but no connection, and its empty Serie is
                ' expected as an empty string, not as Nothing the way Alterar sends it.
                dalCP_Pacotes.GetInstance().Eliminar(7, "", 2S, tr)
                tr.Commit()
            End Using
        End Using
        Assert.Equal({"Eliminar_CP_Pacotes", "Inserir_CP_Pacotes", "Eliminar_CP_Pacote"}, Procedimentos())
        Recebeu("Eliminar_CP_Pacotes", "Carta_Porte", 7, "Serie", "A")
        ' Id_Pacote is expected as a Short, PesoV goes out under the name Peso_V, and the empty
        ' type becomes Nothing.
        Recebeu("Inserir_CP_Pacotes", "Carta_Porte", 7, "Serie", "A", "Id_Pacote", 1S, "Tipo_Pacote", Nothing, "Descricao", "Caixa", "Peso", 2D, "Altura", 40D, "Peso_V", 4.8D)
        Recebeu("Eliminar_CP_Pacote", "Carta_Porte", 7, "Serie", "", "Id_Pacote", 2S)
        dalCP_Pacotes.GetInstance().Eliminar(8, "B", 3S)
        Recebeu("Eliminar_CP_Pacote", "Carta_Porte", 8, "Serie", "B", "Id_Pacote", 3S)
    End Sub

    <Fact>
    Public Sub Pacotes_AlterarListaEFicha()
        Dim p = Pacote()
        p.Serie = ""
        dalCP_Pacotes.GetInstance().Alterar(p)
        ' The expected Alterar parameters include no Descricao or Altura, and the empty Serie is
        ' sent as Nothing.
        Recebeu("Alterar_CP_Pacote", "Carta_Porte", 7, "Serie", Nothing, "Id_Pacote", 1S, "Tipo_Pacote", Nothing, "Peso", 2D, "Peso_V", 4.8D)

        ' Holds one fully filled row for package 1, a bare row for package 2, and a row for
        ' waybill 8 that Lista is expected to leave out.
        Dim t = Tabela("Carta_Porte:Int32,Serie:String,Id_Pacote:Int16,Tipo_Pacote:String,Descricao:String,Peso:Decimal,Comprimento:Decimal,Largura:Decimal," &
                       "Altura:Decimal,Preco:Decimal,PesoV:Decimal,Carta_Porte_Ext:String,Estado:String,BarCode:String",
                       {7, "A", 1S, "CX", "Caixa", 2D, 20D, 30D, 40D, 7D, 4.8D, "1Z1", "ENT", "B1"}, {7, "A", 2S}, {8, "A", 1S})
        Responder("ver_CP_Pacotes", t)
        Dim l = dalCP_Pacotes.GetInstance().Lista(7, "A")
        Recebeu("ver_CP_Pacotes", "Carta_Porte", 7, "Serie", "A")
        Assert.Equal({1S, 2S}, l.Select(Function(x) x.Id_Pacote))
        Assert.Equal({"1Z1", "ENT", "B1"}, {l(0).Carta_Porte_Ext, l(0).Estado, l(0).BarCode})
        Assert.Equal({2D, 4.8D, 7D}, {l(0).Peso, l(0).PesoV, l(0).Preco})

        ' The copy gives this response its own table, apart from the one already supplied for the
        ' list.
        Responder("ver_CP_Pacote", t.Copy())
        Dim f = dalCP_Pacotes.GetInstance().Ficha(7, "A", 2S)
        ' Skipping the Alterar and list calls leaves exactly the one procedure that Ficha is
        ' expected to run.
        Assert.Equal({"ver_CP_Pacote"}, Procedimentos().Skip(2))
        Recebeu("ver_CP_Pacote", "Carta_Porte", 7, "Serie", "A", "Id_Pacote", 2)
        Assert.Equal(2S, f.Id_Pacote)
        ' Package 3 is not in the table, so Ficha returns Nothing.
        Assert.Null(dalCP_Pacotes.GetInstance().Ficha(7, "A", 3S))
    End Sub
End Class
