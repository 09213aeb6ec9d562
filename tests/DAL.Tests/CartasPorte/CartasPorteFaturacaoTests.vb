Imports Classes
Imports DAL

''' <summary>Waybills: billing lists and records, billing alerts, extra costs and manual prices (dalCartas_Porte).</summary>
Public Class CartasPorteFaturacaoTests
    Inherits CartasPorteBase

    ''' <summary>
    ''' One shared instance from GetInstance serves every test in this class.
    ''' </summary>
    Private Shared ReadOnly Dal As dalCartas_Porte = dalCartas_Porte.GetInstance()
    ''' <summary>
    ''' A fixed Guid lets IDs that are sent and read back be compared by value.
    ''' </summary>
    Private Shared ReadOnly G As New Guid("0f8fad5b-d9cb-469f-a165-70867728950e")
    ''' <summary>
    ''' The two dates serve as the range bounds and as the day passed to the calls that take dates.
    ''' </summary>
    Private Shared ReadOnly D1 As Date = #2026-03-02#, D2 As Date = #2026-03-09#

    ''' <summary>Waybills 7A and 7B, then their packages and extras (the loader needs exactly these three result sets).</summary>
    Private Shared Function Faturacao() As DataTable()
        ' The second waybill gives only its number and series, so its other columns are NULL. The
        ' packages are listed out of order (7A, 7B, 7A) and the extras belong to A-7 only. Pacotes
        ' and Extras must therefore be matched to each waybill by its key, not by row position.
        Return {Cartas({"ID", G, "Carta_Porte", 7, "Serie", "A", "Total", 12.5D, "PrecoManualFornecedor", 3D}, {"Carta_Porte", 7, "Serie", "B"}),
                Tabela("Carta_Porte:Int32,Serie:String,Id_Pacote:Int16,Tipo_Pacote:String,Descricao:String,Peso:Decimal,Comprimento:Decimal,Largura:Decimal," &
                       "Altura:Decimal,Preco:Decimal,PesoV:Decimal", {7, "A", 1S, "CX", Nothing, 2D}, {7, "B", 1S}, {7, "A", 2S}),
                Tabela("Serie:String,NumDoc:Int32,Extra:String,Descricao:String,Valor:Decimal,ValorFornecedor:Decimal,TaxaCombustivel:Decimal",
                       {"A", 7, "SAB", "Sábado", 5D, 3D, 0.1D})}
    End Function

    Private Shared Sub DuasCartasComPacotesEExtras(l As List(Of clsCartas_Porte))
        Assert.Equal({"A", "B"}, l.Select(Function(c) c.Serie))
        ' 7B has no ID, so ID stays Nothing instead of becoming a string.
        Assert.Equal({G.ToString(), Nothing}, l.Select(Function(c) c.ID))
        ' PrecoManual is never given, so it reads as NULL and is expected to load as 0.
        Assert.Equal({12.5D, 3D, 0D}, {l(0).Total, l(0).PrecoManualFornecedor, l(0).PrecoManual})
        Assert.Equal({1S, 2S}, l(0).Pacotes.Select(Function(p) p.Id_Pacote))
        Assert.Equal(2D, l(0).Pacotes(0).Peso)
        Assert.Single(l(1).Pacotes)
        Assert.Equal(5D, Assert.Single(l(0).Extras).Valor)
        Assert.Empty(l(1).Extras)
    End Sub

    <Fact>
    Public Sub ListaFaturacao_PorListaEPorDatas()
        Responder("Ver_CP_Faturacao_Lista", Faturacao())
        DuasCartasComPacotesEExtras(Dal.Lista_Faturacao(New List(Of String) From {"A-7", "B-7"}))
        ' The list goes to the procedure as one XML parameter, with one Carta_Porte element per
        ' entry in list order.
        Recebeu("Ver_CP_Faturacao_Lista", "Lista", "<Cartas_Porte><Carta_Porte>A-7</Carta_Porte><Carta_Porte>B-7</Carta_Porte></Cartas_Porte>")
        Responder("Ver_CP_Faturacao_Lista_Recolhas", Faturacao())
        DuasCartasComPacotesEExtras(Dal.Lista_Faturacao_Recolhas(New List(Of String) From {"A-7"}))
        Recebeu("Ver_CP_Faturacao_Lista_Recolhas", "Lista", "<Cartas_Porte><Carta_Porte>A-7</Carta_Porte></Cartas_Porte>")
        Responder("Ver_CP_Faturacao", Faturacao())
        DuasCartasComPacotesEExtras(Dal.Lista_Faturacao(D1, D2))
        Recebeu("Ver_CP_Faturacao", "DataInicio", D1, "DataFim", D2)
        ' Any other number of result sets lists nothing.
        Responder("Ver_CP_Faturacao", Faturacao().Take(2).ToArray())
        ' The answer has only the waybills and their packages, without the extras set.
        Assert.Empty(Dal.Lista_Faturacao(D1, D2))
    End Sub

    <Fact>
    Public Sub ListaFaturacaoRecolhas_PorDatas_JuntaOsPacotesACadaRecolha()
        ' The second pickup has mostly NULL columns. Packages link to pickups by
        ' Num_Carta_Porte_Ext: 501 gets weights 1 and 3.5, and 502 gets 2.
        Responder("Ver_CP_Faturacao_Recolhas",
                  Tabela("ID:Guid,Cliente:String,Servico:String,Contacto:String,Nome:String,Morada1:String,Morada2:String,CodigoPostal:String,Cidade:String," &
                         "Pais:String,Num_Carta_Porte_Ext:String,Total_Pacotes:Int16,Peso:Decimal,M3:Decimal,Data:DateTime,Estado:String,Observacoes:String,ReferenciaCliente:String",
                         {G, "C1", "RF", "Rui", "Loja", Nothing, Nothing, "1000", "Lisboa", "PT", "501", 2S, 4.5D}, {Nothing, "C2", "RF", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, "502"}),
                  Tabela("Num_Carta_Porte_Ext:String,Tipo_Pacote:String,Peso:Decimal,Comprimento:Decimal,Largura:Decimal,Altura:Decimal",
                         {"501", "CX", 1D}, {"502", "CX", 2D}, {"501", "EN", 3.5D}))
        Dim l = Dal.Lista_Faturacao_Recolhas(D1, D2)
        Recebeu("Ver_CP_Faturacao_Recolhas", "DataInicio", D1, "DataFim", D2)
        ' The external number "501" becomes Carta_Porte 501 as an integer.
        Assert.Equal({501, 502}, l.Select(Function(c) c.Carta_Porte))
        ' The columns are mapped to other fields: Servico becomes Serie, Contacto becomes De, Nome
        ' becomes NomeRemetente and Cidade becomes CidadeRemetente.
        Assert.Equal({"RF", "Rui", "Loja", "Lisboa"}, {l(0).Serie, l(0).De, l(0).NomeRemetente, l(0).CidadeRemetente})
        ' The pickup's Peso becomes Total_Kgs.
        Assert.Equal({4.5D, 2D}, {l(0).Total_Kgs, l(0).Total_Pacotes})
        Assert.Equal({1D, 3.5D}, l(0).Pacotes.Select(Function(p) p.Peso))
        Assert.Equal(2D, Assert.Single(l(1).Pacotes).Peso)
    End Sub

    <Fact>
    Public Sub CartasPorteFaturar_RegistarFaturacao_AnuladasEErros()
        Responder("Ver_Cartas_Porte_Por_Faturar", Tabela("CartaPorte:String", {"A-7"}, {"A-8"}))
        ' The result is the CartaPorte column of every row, in row order.
        Assert.Equal({"A-7", "A-8"}, Dal.Cartas_Porte_Faturar(D1))
        Recebeu("Ver_Cartas_Porte_Por_Faturar", "Dia", D1)

        Dal.RegistarFaturacao(New List(Of clsCartas_Porte) From {New clsCartas_Porte With {.Carta_Porte = 101, .Serie = "A"}, New clsCartas_Porte With {.Carta_Porte = 102, .Serie = "A"}})
        ' This XML uses lowercase element names, numero and serie, unlike the Lista parameters.
        Recebeu("RegistarFaturacao", "Cartas_Porte", "<cartas_porte><carta_porte><numero>101</numero><serie>A</serie></carta_porte>" &
                "<carta_porte><numero>102</numero><serie>A</serie></carta_porte></cartas_porte>")
        Servidor.Limpar()
        ' An empty list makes no call at all.
        Dal.RegistarFaturacao(New List(Of clsCartas_Porte))
        Assert.Empty(Procedimentos())

        Responder("verCartasPorteAnulasFaturacao", Tabela("CartaPorte:String", {"A-8"}))
        Assert.Equal({"A-8"}, Dal.verCartasPorteAnulasFaturacao(New List(Of String) From {"A-7", "A-8"}))
        ' Here the element names are uppercase.
        Recebeu("verCartasPorteAnulasFaturacao", "CartasPorte", "<CARTASPORTE><CARTAPORTE>A-7</CARTAPORTE><CARTAPORTE>A-8</CARTAPORTE></CARTASPORTE>")

        Responder("ver_Cartas_Porte_Erro_Faturacao", Tabela("Carta_Porte:Int32,Serie:String,Utilizador:String,Cliente:String,Nome:String,Servico:String," &
                  "NomeDestinatario:String,CidadeDestinatario:String,Seguimento_Observacoes:String,Data:DateTime", {7, "A", "u", "C1", "Ana", "24H", Nothing, Nothing, "x", D1}, {8, "B"}))
        Dim erros = Dal.ver_Cartas_Porte_Erro_Faturacao()
        Assert.Equal({7, 8}, erros.Select(Function(e) e.Carta_Porte))
        Assert.Equal({"Ana", "x"}, {erros(0).Nome, erros(0).Seguimento_Observacoes})
        Assert.Equal(D1, erros(0).Data)
        Dal.Registar_Cartas_Porte_Erro_Faturacao_Verificado(erros(1))
        ' Only the number and series are sent to mark the row as checked.
        Recebeu("Registar_Cartas_Porte_Erro_Faturacao_Verificado", "Carta_Porte", 8, "Serie", "B")
    End Sub

    <Fact>
    Public Sub AlertasDeFaturacao()
        ' Alerta is a Byte column.
        Responder("getAlertasFaturacao", Tabela("Alerta:Byte,Descricao:String", {CByte(1), "Peso"}, {CByte(2), "Medidas"}))
        Assert.Equal("Medidas", Dal.getAlertasFaturacao()(1).Descricao)
        Dim alerta As New CartaPorteAlertaFaturacao With {.CartaPorte = G, .Alerta = 3, .Operador = "op", .Observacoes = "obs"}
        Dal.gravarAlerta(alerta)
        ' The alert number 3 is sent as a Byte.
        Recebeu("gravarCartaPorteAlerta", "CartaPorte", G, "Alerta", CByte(3), "Operador", "op", "Observacoes", "obs")
        Dal.gravarAlerta(New CartaPorteAlertaFaturacao With {.CartaPorte = G, .Alerta = 3, .Operador = "op"})
        ' Without observations, the Observacoes parameter is sent as NULL.
        Recebeu("gravarCartaPorteAlerta", "Observacoes", Nothing)
        ' An empty operator is sent as NULL.
        Dal.EliminarCartaPorteAlerta(alerta, "")
        Recebeu("EliminarCartaPorteAlerta", "CartaPorte", G, "Alerta", CByte(3), "Operador", Nothing)

        Dim pedidos = Tabela("CartaPorte:Guid,Alerta:Byte,OperadorAprovacao:String,Aprovado:Boolean", {G, CByte(3), "ana", True}, {Guid.Empty, CByte(4), Nothing, False})
        Responder("getCartaPorteAlertaFaturacaoPorAprovarAdministracao", pedidos)
        ' The same rows answer both procedures; Copy gives the second answer its own table
        ' instance.
        Responder("getCartaPorteAlertaFaturacaoPorTratar", pedidos.Copy())
        Assert.Equal({CByte(3), CByte(4)}, Dal.getAlertaPorAprovarAdministracao().Select(Function(p) p.Alerta))
        ' Two rows are answered, but only the one with CartaPorte G and Alerta 3 is expected back.
        Dim pedido = Assert.Single(Dal.getAlertaPorTratar(3))
        Recebeu("getCartaPorteAlertaFaturacaoPorTratar", "Alerta", CByte(3))
        Assert.Equal(G, pedido.CartaPorte)
        Assert.True(pedido.Aprovado)
        Dal.RegistarAlertaTratado(pedido)
        ' The row's OperadorAprovacao is sent as Operador.
        Recebeu("RegistarAlertaTratado", "CartaPorte", G, "Alerta", CByte(3), "Operador", "ana")
        Dal.RegistarAlertaAprovarAdministracao(pedido)
        ' Aprovado is sent under the name Aprovador.
        Recebeu("RegistarAlertaAprovarAdministracao", "CartaPorte", G, "Alerta", CByte(3), "Aprovador", True, "Operador", "ana")
    End Sub

    <Fact>
    Public Sub CustosExtraEPrecosManuais()
        Dim extra As New CartaPorteExtra With {.CartaPorte = G, .Extra = "SAB", .Descricao = "", .Valor = 5D, .TaxaCombustivel = 0.1D}
        Dal.InserirCartaorteCustoExtra(extra, "op")
        ' The empty Descricao and the unset ValorFornecedor are both sent as NULL.
        Recebeu("InserirCartaPorteCustoExtra", "CartaPorte", G, "Extra", "SAB", "Descricao", Nothing, "Valor", 5D, "ValorFornecedor", Nothing, "TaxaCombustivel", 0.1D, "Operador", "op")
        Dal.EliminarCartaPorteCustoExtra(extra, "op")
        ' The delete identifies the extra by waybill, Extra and Descricao.
        Recebeu("EliminarCartaPorteCustoExtra", "CartaPorte", G, "Extra", "SAB", "Descricao", Nothing, "Operador", "op")
        Responder("getExtras", Tabela("Extra:String,Descricao:String", {"SAB", "Sábado"}, {"URG", "Urgente"}))
        Assert.Equal("Urgente", Dal.getExtras()(1).Descricao)
        ' The fuel rate is passed as the string "0.1" and sent as that string.
        Dal.RegistarExtras(G, "SAB", "Sábado", 5D, 3D, "0.1")
        Recebeu("Registar_Extras", "Carta_Porte_ID", G, "Extra", "SAB", "Descricao", "Sábado", "Valor", 5D, "ValorFornecedor", 3D, "TaxaCombustivel", "0.1")
        Dal.RegistarPrecoManual(G, 10D, 0D, 1.5D, "op")
        ' A ValorFornecedor of 0 is sent as 0, not as NULL.
        Recebeu("RegistarPrecoManual", "CartaPorte", G, "Valor", 10D, "ValorFornecedor", 0D, "ValorTaxaCombustivel", 1.5D, "Operador", "op")
        Dal.RegistarEmailAlteracaoPrecoManual("A-7", 10D, 6D, 1.5D, "Ana", D1)
        Recebeu("RegistarEmailAlteracaoPrecoManual", "CartaPorte", "A-7", "PrecoManual", 10D, "PrecoManualFornecedor", 6D, "PrecoManualTaxaCombustivel", 1.5D,
                "NomeOperador", "Ana", "DataCartaPorte", D1)
    End Sub
End Class
