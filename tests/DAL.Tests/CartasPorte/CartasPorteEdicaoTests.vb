Imports System.Data.SqlClient
Imports Classes
Imports DAL

''' <summary>Waybills: numbering, creating, deleting and updating (dalCartas_Porte).</summary>
Public Class CartasPorteEdicaoTests
    Inherits CartasPorteBase

    ''' <summary>
    ''' One shared instance from GetInstance serves every test in this class.
    ''' </summary>
    Private Shared ReadOnly Dal As dalCartas_Porte = dalCartas_Porte.GetInstance()
    ''' <summary>
    ''' A fixed Guid lets IDs that are sent and read back be compared by value.
    ''' </summary>
    Private Shared ReadOnly G As New Guid("0f8fad5b-d9cb-469f-a165-70867728950e")

    <Fact>
    Public Sub getNextNumber_LeAsSaidasEEnviaASerieDada()
        ' The answer's Serie and number differ from what is sent. The assertions therefore show
        ' that getNextNumber copies the procedure's outputs back onto the waybill rather than
        ' keeping its input.
        Responder("getCartaPorteNextNumber", Tabela("Serie:String,Carta_Porte:Int32,CartaPorte:String", {"B", 42, "A-7"}))
        Dim cp As New clsCartas_Porte With {.Serie = "A"}
        Dal.getNextNumber(cp)
        Assert.Equal({"B", "42", "A-7"}, {cp.Serie, CStr(cp.Carta_Porte), cp.CartaPorte})
        ' Carta_Porte is expected with the value Nothing: the number is an output, so no value is
        ' sent for it.
        Recebeu("getCartaPorteNextNumber", "Serie", "A", "Carta_Porte", Nothing)

        ' No series: output only, so none is sent; a NULL number throws before the commit.
        Responder("getCartaPorteNextNumber", Tabela("Serie:String,Carta_Porte:Int32", {"C", Nothing}))
        Assert.ThrowsAny(Of InvalidCastException)(Sub() Dal.getNextNumber(New clsCartas_Porte()))
        ' The call is still recorded after the throw, so its parameters can be inspected. Names
        ' here carry the "@" prefix.
        Dim serie = Chamada("getCartaPorteNextNumber").Parametros.Single(Function(p) p.Nome = "@Serie")
        Assert.True(serie.Saida)
        Assert.Equal(DBNull.Value, serie.Valor)
    End Sub

    <Fact>
    Public Sub NextCod_SerieDefeito_ProximoNumero()
        Responder("Ver_Cp_Next_Cod", Tabela("Cod:Int32", {17}))
        Assert.Equal(17, Dal.NextCod("A"))
        Recebeu("Ver_Cp_Next_Cod", "Serie", "A")
        Responder("ver_serie_Por_Defeito", Tabela("Serie:String", {"B"}))
        Assert.Equal("B", Dal.Serie_Defeito())
        Responder("getCartaPorteProximoNumero", Tabela("N:String", {"000123"}))
        Assert.Equal("000123", Dal.ProximoNumero())

        ' No row: 0 and "", also on the caller's transaction.
        Servidor.Limpar()
        ' The overloads that take a transaction run on the caller's open connection. The Using
        ' blocks end without a commit.
        Using cnn As New SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using tr = cnn.BeginTransaction()
                Assert.Equal(0, Dal.NextCod("A", tr))
                Assert.Equal("", Dal.Serie_Defeito(tr))
            End Using
        End Using
        ' Servidor.Limpar ran before these calls, so only the two calls made on the transaction
        ' are listed, in call order.
        Assert.Equal({"Ver_Cp_Next_Cod", "ver_serie_Por_Defeito"}, Procedimentos())
    End Sub

    Private Shared Function NovaCarta() As clsCartas_Porte
        ' These values exercise the conversions. The empty NomeRemetente is sent as NULL, "a&b"
        ' has to be escaped in the package XML, and PagamentoPortes.RemetentePaga is sent as 2.
        Return New clsCartas_Porte With {.Cliente = "C1", .Servico = "24H", .NomeRemetente = "", .Tipo_Destinatario = "P"c, .Tipo = "N"c,
            .Valor = 10D, .Valor_Forma_Irregular = 1.5D, .Data = #2026-03-02#, .PagamentoPortes = PagamentoPortesTipo.RemetentePaga,
            .Pacotes = New List(Of clsCP_Pacotes) From {New clsCP_Pacotes With {.Id_Pacote = 1, .Descricao = "a&b", .Peso = 2D, .Altura = 40D, .Largura = 30D, .Comprimento = 20D}}}
    End Function

    <Fact>
    Public Sub Inserir_GravaMoradaNaMesmaTransacaoEDevolveAsSaidas()
        ' ID is answered as a Guid and read back into the string property ID.
        Responder("Inserir_Carta_Porte", Tabela("CartaPorte:String,Carta_Porte:Int32,Serie:String,ID:Guid", {"A-7", 7, "A", G}))
        Dim cp = NovaCarta()
        ' With an access point and its address set, Inserir calls GravarMorada before
        ' Inserir_Carta_Porte.
        cp.AccessPointID = "AP1" : cp.AccessPointMorada = New clsMorada With {.Morada = G, .Nome = "Loja"}
        Dal.Inserir(cp)
        Assert.Equal({"GravarMorada", "Inserir_Carta_Porte"}, Procedimentos())
        Assert.Equal({"A-7", "7", "A", G.ToString()}, {cp.CartaPorte, CStr(cp.Carta_Porte), cp.Serie, cp.ID})
        ' De goes as an empty string while the empty NomeRemetente goes as NULL. The package XML
        ' keeps a fixed element order and writes an empty Tipo_Pacote.
        Recebeu("Inserir_Carta_Porte", "Cliente", "C1", "NomeRemetente", Nothing, "De", "", "Valor", 10D, "PagamentoPortes", 2,
                "AccessPointID", "AP1", "Pacotes", "<Pacotes><Pacote><Id_Pacote>1</Id_Pacote><Tipo_Pacote></Tipo_Pacote><Descricao>a&amp;b</Descricao>" &
                "<Peso>2</Peso><Comprimento>20</Comprimento><Largura>30</Largura><Altura>40</Altura></Pacote></Pacotes>")

        ' Without an access point no address is saved; NULL outputs throw before the commit.
        Servidor.Limpar()
        ' No answer is queued after Servidor.Limpar, so the outputs of Inserir_Carta_Porte come
        ' back NULL.
        Assert.ThrowsAny(Of InvalidCastException)(Sub() Dal.Inserir(NovaCarta()))
        Assert.Equal({"Inserir_Carta_Porte"}, Procedimentos())

        ' No answer is needed here; the test only checks the number and series that are sent.
        Dal.Eliminar(7, "A")
        Recebeu("Eliminar_Carta_Porte", "Carta_Porte", 7, "Serie", "A")
    End Sub

    Private Shared Function CartaParaAlterar() As clsCartas_Porte
        Dim cp = NovaCarta()
        ' Total_Pacotes is set to 5 so the test can show that Alterar recounts it from the Pacotes
        ' list.
        cp.Carta_Porte = 9 : cp.Serie = "A" : cp.Total_Pacotes = 5
        ' Conversao is the factor applied to the package's dimensions, and Taxa_Combustivel is
        ' copied onto the waybill.
        cp.Servico_Ficha = New clsServicos With {.Conversao = 0.0002D, .Taxa_Combustivel = 0.1D}
        Return cp
    End Function

    <Fact>
    Public Sub Alterar_CalculaPrecosEscreveCopiaXmlEEnviaCadaCampo()
        ' This single answer serves both ver_Servico_Preco calls that Alterar makes.
        Responder("ver_Servico_Preco", Tabela("Preco:Decimal,Peso:Decimal", {3D, 2D}, {7D, 4.8D}))
        ' A fresh temporary folder holds the XML copy that Alterar writes, so the test can find
        ' the file and delete it.
        Dim pasta = IO.Directory.CreateTempSubdirectory().FullName
        Dim cp = CartaParaAlterar()
        Try
            ' PastaXML is shared state. Resetting it in Finally keeps later tests from writing
            ' files, even when Alterar throws.
            DALConn.PastaXML = pasta
            Dal.Alterar(cp, "op")
        Finally
            DALConn.PastaXML = Nothing
        End Try
        ' The file name starts with the series and number ("A9") and ends with the operator
        ' ("-op.xml").
        Dim ficheiro = Assert.Single(IO.Directory.GetFiles(pasta, "A9-*-op.xml"))
        Assert.Contains("<Cliente>C1</Cliente>", IO.File.ReadAllText(ficheiro))
        IO.Directory.Delete(pasta, True)

        ' The package is priced by its volumetric weight (40 x 30 x 20 x 0.0002 = 4.8), the waybill by the greater total.
        Assert.Equal({7D, 7D, 4.8D, 0.0002D, 0.1D}, {cp.Pacotes(0).Preco, cp.Total, cp.Total_Kgs, cp.Relacao, cp.Taxa_Combustivel})
        Assert.Equal({"ver_Servico_Preco", "ver_Servico_Preco", "Alterar_Carta_Porte"}, Procedimentos())
        ' The price lookup sends 4.8, the volumetric weight, rather than the package's actual
        ' weight of 2. Tipo "N"c is sent as the string "N".
        Recebeu("ver_Servico_Preco", "Cliente", "C1", "Servico", "24H", "Peso", 4.8D, "Tipo", "N")
        ' Total_Pacotes is sent as the Short 1, the count of the Pacotes list, not the 5 set on
        ' the waybill.
        Recebeu("Alterar_Carta_Porte", "Carta_Porte", 9, "Serie", "A", "Total_Pacotes", 1S, "Total_Kgs", 4.8D, "Total", 7D,
                "Valor_Forma_Irregular", 1.5D, "Operador", "op", "NomeRemetente", Nothing, "Para", "")
    End Sub

    <Fact>
    Public Sub Alterar_PesoAcimaDoLimiteFalhaSemGravar()
        Responder("ver_Servico_Preco", Tabela("Preco:Decimal", {1D}))
        Dim cp = CartaParaAlterar()
        ' A weight of 10,000,000 puts the package above the limit that Alterar enforces.
        cp.Pacotes(0).Peso = 10000000D
        ' Assert.Throws requires exactly System.Exception; a subclass would fail the test.
        Assert.Throws(Of Exception)(Sub() Dal.Alterar(cp, "op"))
        Assert.DoesNotContain("Alterar_Carta_Porte", Procedimentos())
    End Sub

    <Fact>
    Public Sub getFilial_LeAFilialDevolvidaPeloProcedimento()
        ' The answer's CartaPorte column is read into the waybill's Filial.
        Responder("getCartaPorteFilial", Tabela("CartaPorte:String", {"LX"}))
        Dim cp As New clsCartas_Porte With {.Num_Carta_Porte_Ext = "123"}
        Dal.getFilial(cp)
        Assert.Equal("LX", cp.Filial)
        ' The external number is sent under the parameter name CartaPorte.
        Recebeu("getCartaPorteFilial", "CartaPorte", "123")
    End Sub

    <Fact>
    Public Sub Validar_AlterarServico_Cliente_Empresa()
        ' The empty Cliente is sent as NULL. The unset PagamentoPortes is sent as 1, and the unset
        ' ContaTerceiros as NULL.
        Dal.Validar(New clsCartas_Porte With {.Carta_Porte = 9, .Serie = "A", .Cliente = "", .PaisDestinatario = "PT", .ReferenciaCliente = "R1"})
        Recebeu("ValidarCartaPorte", "Carta_Porte", 9, "Serie", "A", "Cliente", Nothing, "PaisDestinatario", "PT", "ReferenciaCliente", "R1",
                "PagamentoPortes", 1, "ContaTerceiros", Nothing)
        Dal.AlterarServico(9, "A", "48H", "u")
        Recebeu("Alterar_Carta_Porte_Servico", "Carta_Porte", 9, "Serie", "A", "Servico", "48H", "Utilizador", "u")
        Dal.AlterarCartaPorteCliente(G, "C2", "op")
        Recebeu("AlterarCartaPorteCliente", "ID", G, "Cliente", "C2", "Operador", "op")
        ' Some properties are renamed on the way out: Empresa goes as Empresa_Externa and
        ' NumeroExterno as Num_Carta_Porte_Ext.
        Dal.AlterarCartaPorteEmpresa(New CartaPorteEmpresa With {.CartaPorte = G, .Empresa = "UPS", .Servico = "EXP", .NumeroExterno = "1Z", .Recolha = True}, "op")
        Recebeu("AlterarCartaPorteEmpresa", "CartaPorte", G, "Empresa_Externa", "UPS", "Servico", "EXP", "Num_Carta_Porte_Ext", "1Z", "Recolha", True, "Operador", "op")
    End Sub

    <Fact>
    Public Sub AlterarEmpresaExterna_EnviaSerieComoTextoENumeroComoInteiro()
        ' The empty external number is sent as NULL and the number 9 as an integer.
        Dal.Alterar_Carta_Porte_Empresa_Ext("A", 9, "UPS", "", "EXP")
        Recebeu("Alterar_Carta_Porte_Empresa_Externa", "Serie", "A", "Carta_Porte", 9, "Empresa_Externa", "UPS", "Num_Carta_Porte_Ext", Nothing, "Servico_Ext", "EXP")
    End Sub

    <Fact>
    Public Sub AlteracoesExternasEPesos()
        ' These procedures take the number as the string "9" and send it unchanged as a string.
        Dal.Alterar_Correos("A", "9", "PQ1", 2)
        Recebeu("UpdateCPExternaCorreos", "Serie", "A", "Carta_Porte", "9", "Barcode", "PQ1", "Id_Pacote", 2)
        Dal.Alterar_Ontime("A", "9", 3)
        Recebeu("UpdateCPExternaOntime", "Serie", "A", "Carta_Porte", "9", "Id_Pacote", 3)
        Dal.Alterar_SV("A", "9", 4)
        Recebeu("UpdateCPExternaSV", "Serie", "A", "Carta_Porte", "9", "Id_Pacote", 4)
        ' The parameter names here are lowercase, as in volumetria and peso.
        Dal.UpdateValorPesoVPacotes("A", "9", 1.5D)
        Recebeu("UpdateValorPesoVPacotes", "Serie", "A", "Carta_Porte", "9", "volumetria", 1.5D)
        Dal.UpdateValorPesoAWB("A", "9", 2.5D, 3D)
        Recebeu("UpdateValorPesoAWB", "Serie", "A", "Carta_Porte", "9", "peso", 2.5D, "volumetria", 3D)
    End Sub
End Class
