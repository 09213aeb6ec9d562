Imports Classes
Imports DAL

Public Class PedidosCartaPorteTests
    Inherits TesteServidor

    ''' <summary>
    ''' An existing address key placed on the sender. Inserir is expected to replace it.
    ''' </summary>
    Private Shared ReadOnly Antiga As Guid = Guid.NewGuid()

    Private Shared Function Pedido(cliente As String) As PedidoCartaPorte
        ' Referencia is empty and Observacoes is unset, so both should reach the server as
        ' Nothing. The recipient has no address key.
        Return New PedidoCartaPorte With {.Cliente = cliente, .CartaPorte = "CP1", .Referencia = "", .Servico = "24H", .COD = 12.5D, .DAC = "N",
            .TipoPacote = "CX", .DescricaoVolumes = "livros", .NCaixas = 2, .PesoTotal = 3.5D, .Comprimento = 1D, .Largura = 2D, .Altura = 3D,
            .MoradaRemetente = New clsMorada With {.Morada = Antiga, .Nome = "Loja " & cliente}, .MoradaDestinatario = New clsMorada With {.Nome = "Ana", .Cidade = "Porto"}}
    End Function

    <Fact>
    Public Sub Inserir_UmPedido_MoradasNovasEDepoisOPedido()
        Dim p = Pedido("CLI")
        PedidosCartaPorte.GetInstance().Inserir(p)
        ' Inserir makes three calls in a fixed order: the sender address, the recipient address,
        ' then the order.
        Assert.Equal({"Inserir_Morada", "Inserir_Morada", "InserirPedidoCartaPorte"}, Procedimentos())
        ' Both addresses get new keys written back into the objects. The sender's earlier key is
        ' replaced, and the two new keys differ.
        Dim remetente = p.MoradaRemetente.Morada.Value, destinatario = p.MoradaDestinatario.Morada.Value
        Assert.NotEqual(Antiga, remetente)
        Assert.NotEqual(remetente, destinatario)
        ' The first call inserts the sender address under its new key and name.
        Assert.Equal(Of Object)(remetente, Servidor.Chamadas(0).Valor("Morada"))
        Assert.Equal(Of Object)("Loja CLI", Servidor.Chamadas(0).Valor("Nome"))
        Recebeu("Inserir_Morada", "Morada", destinatario, "Nome", "Ana", "Cidade", "Porto")
        ' The order refers to both new address keys, and every field passes under its own name.
        Recebeu("InserirPedidoCartaPorte", "Cliente", "CLI", "CartaPorte", "CP1", "Referencia", Nothing, "Servico", "24H", "MoradaRemetente", remetente,
                "MoradaDestinatario", destinatario, "COD", 12.5D, "DAC", "N", "Observacoes", Nothing, "TipoPacote", "CX", "DescricaoVolumes", "livros",
                "NCaixas", 2, "PesoTotal", 3.5D, "Comprimento", 1D, "Largura", 2D, "Altura", 3D)
    End Sub

    <Fact>
    Public Sub Inserir_Lista_CadaPedidoNaOrdem_ParaNoPrimeiroErro()
        ' An empty list makes no calls.
        PedidosCartaPorte.GetInstance().Inserir(New List(Of PedidoCartaPorte))
        Assert.Empty(Procedimentos())
        PedidosCartaPorte.GetInstance().Inserir(New List(Of PedidoCartaPorte) From {Pedido("C1"), Pedido("C2")})
        ' Two orders at three calls each give six. Chamadas(3) is the second order's sender
        ' address, which shows the orders are sent one after the other.
        Assert.Equal(6, Procedimentos().Length)
        Assert.Equal({"C1", "C2"}, Servidor.Chamadas.Where(Function(c) c.Procedimento = "InserirPedidoCartaPorte").Select(Function(c) CStr(c.Valor("Cliente"))))
        Assert.Equal(Of Object)("Loja C2", Servidor.Chamadas(3).Valor("Nome"))

        Servidor.Limpar()
        Dim semMorada = Pedido("C2")
        semMorada.MoradaDestinatario = Nothing
        ' The second order has no recipient. Its sender address is inserted before the null
        ' recipient throws, so four calls are recorded: three for the first order and one for the
        ' second.
        Assert.Throws(Of NullReferenceException)(Sub() PedidosCartaPorte.GetInstance().Inserir(New List(Of PedidoCartaPorte) From {Pedido("C1"), semMorada}))
        Assert.Equal({"Inserir_Morada", "Inserir_Morada", "InserirPedidoCartaPorte", "Inserir_Morada"}, Procedimentos())
    End Sub

    Private Shared Function Pendentes() As DataTable
        Dim m = Guid.NewGuid()
        ' Each row flattens both addresses into prefixed columns. The second row has a null COD, a
        ' null recipient key and a null sender city.
        Return Tabela("ID:Int32,Cliente:String,COD:Decimal,NCaixas:Int32,MoradaDestinatarioMorada:Guid,MoradaDestinatarioNome:String,MoradaRemetenteNome:String,MoradaRemetenteCidade:String",
                      {5, "C1", 12.5D, 2, m, "Ana", "Loja", "Braga"}, {7, "C2", Nothing, 1, Nothing, "Rui", "Outra", Nothing})
    End Function

    <Fact>
    Public Sub ListaPendentes_EEmErro_MoradasDaMesmaLinha()
        ' The same checks run against the pending list and the error list.
        For Each proc In {"getPedidoCartaPortePendentes", "getPedidoCartaPortePendentesEmErro"}
            Servidor.Limpar()
            Dim lista = If(proc.EndsWith("Erro"), PedidosCartaPorte.GetInstance().ListaPendentesEmErro(), PedidosCartaPorte.GetInstance().ListaPendentes())
            ' With no reply, each list is empty rather than Nothing.
            Assert.Empty(lista)
            Responder(proc, Pendentes())
            lista = If(proc.EndsWith("Erro"), PedidosCartaPorte.GetInstance().ListaPendentesEmErro(), PedidosCartaPorte.GetInstance().ListaPendentes())
            ' Both reads went to the procedure under test.
            Assert.Equal({proc, proc}, Procedimentos())
            Assert.Equal({5, 7}, lista.Select(Function(p) p.ID))
            ' A null COD is read as 0.
            Assert.Equal({12.5D, 0D}, lista.Select(Function(p) p.COD))
            Assert.Equal({"Ana", "Rui"}, lista.Select(Function(p) p.MoradaDestinatario.Nome))
            Assert.NotNull(lista(0).MoradaDestinatario.Morada)
            ' A null recipient key stays Nothing.
            Assert.Null(lista(1).MoradaDestinatario.Morada)
            Assert.Equal({"Loja", "Outra"}, lista.Select(Function(p) p.MoradaRemetente.Nome))
            Assert.Equal("Braga", lista(0).MoradaRemetente.Cidade)
        Next
    End Sub

    <Fact>
    Public Sub RegistarErros_UmXmlComTodos()
        PedidosCartaPorte.GetInstance().RegistarErros(New List(Of PedidoCartaPorte) From {New PedidoCartaPorte With {.ID = 5, .ErroExportacao = "X"}, New PedidoCartaPorte With {.ID = 7, .ErroExportacao = "Y"}})
        ' All orders go in one call as a single XML document, with one PEDIDO per order holding
        ' its ID and ERRO.
        Recebeu("RegistarErrosConvercaoPedidosCartaPorte", "Erros", "<PEDIDOS><PEDIDO><ID>5</ID><ERRO>X</ERRO></PEDIDO><PEDIDO><ID>7</ID><ERRO>Y</ERRO></PEDIDO></PEDIDOS>")
        PedidosCartaPorte.GetInstance().RegistarErros(New List(Of PedidoCartaPorte) From {New PedidoCartaPorte With {.ID = 5, .ErroExportacao = "Peso <= 0 & sem morada"}})
        ' The error text contains <, = and &. Parsing the sent XML must give back exactly the
        ' original text, so these characters are escaped rather than breaking the document.
        Assert.Equal("Peso <= 0 & sem morada", System.Xml.Linq.XElement.Parse(CStr(Chamada("RegistarErrosConvercaoPedidosCartaPorte").Valor("Erros"))).Descendants("ERRO").Single().Value)
    End Sub
End Class
