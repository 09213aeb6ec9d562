Imports System.Globalization
Imports System.Reflection
Imports Classes
Imports DAL

''' <summary>
''' Tests for dalUtilizadores. Responder queues the result tables a stored procedure returns, and
''' Recebeu checks the parameter name and value pairs the DAL sent. Chamada and Procedimentos
''' inspect the recorded calls.
''' </summary>
Public Class UtilizadoresTests
    Inherits TesteServidor

    ''' <summary>
    ''' Column spec in Name:Type form, read by Tabela. Boolean columns here get False from Contas.
    ''' DateTime columns such as HoraLimiteRecolha and DataEntrega carry the times the tests assert.
    ''' </summary>
    Private Const ColunasConta As String = "Username:String,Password:String,Nome:String,Cargo:String,Email:String,Contacto:String,Telefone:String," &
        "Morada:String,Codigo_Postal:String,Localidade:String,Pais:String,Desconto_Taxa_Combustivel:Decimal,Desconto_Contra_Reembolso_Nacional:Decimal," &
        "Desconto_Contra_Reembolso_Internacional:Decimal,Desconto_Seguro_Nacional:Decimal,Desconto_Seguro_Internacional:Decimal,NIF:String," &
        "Conta_Faturacao:String,UPS_Conta:String,UPS_User:String,UPS_Pass:String,Filial:String,EmailsValidacaoPackingList:String,AgenciaEnvialia:String," &
        "AgenciaTipsa:String,AgenciaSV:String,ExportacaoAutomatica:Boolean,ContaSuspensa:Boolean,ContaTerceiros:String,PagamentoPortes:Int32," &
        "PagamentoDespesasAlfandegarias:Int32,PagamentoDespesasAlfandegariasConta:String,AtualizarDados:Boolean,AgendamentoEntrega:Boolean," &
        "CTTExpressoCentro:String,FaturacaoConsolidada:Boolean,RotaRecolha:String,RotaEntrega:String,DataEntrega:DateTime,RecolhaFema:Boolean," &
        "AgendamentoRecolha:Boolean,HoraLimiteRecolha:DateTime,PagamentoAto:Boolean,Particular:Boolean,NotificacaoEmail:Boolean,NotificacaoSMS:Boolean," &
        "NotificacaoTelefone:Boolean,DeFerias:Boolean,Cotacao:Boolean,EtiquetaImpressao:Boolean,FilialExterna:Boolean,Entidade:Guid"

    ''' <summary>Accounts with every column the mappings read; each row is name, value pairs, flags False unless given.</summary>
    Private Shared Function Contas(ParamArray linhas()() As Object) As DataTable
        ' Passing only the spec gives an empty table with typed columns, so the rows below can set
        ' any column by name.
        Dim t As DataTable = Tabela(ColunasConta)
        For Each l In linhas
            Dim r As DataRow = t.NewRow()
            For Each c As DataColumn In t.Columns
                ' Flags are preset to False before the pairs are applied, so an unnamed flag is
                ' never DBNull. A test that wants a null flag passes Nothing explicitly, as Ficha
                ' does with AgendamentoEntrega.
                If c.DataType Is GetType(Boolean) Then r(c) = False
            Next
            ' Even positions hold column names and odd positions hold values. For example,
            ' {"Username","cli1","PagamentoPortes",3} runs with i = 0 and i = 2.
            For i = 0 To l.Length - 1 Step 2
                ' Nothing is stored as DBNull.Value, so the mapping sees a database null. The
                ' login test's Email Nothing is expected to read back as "".
                r(CStr(l(i))) = If(l(i + 1), DBNull.Value)
            Next
            t.Rows.Add(r)
        Next
        Return t
    End Function

    ''' <summary>
    ''' One third-party account with a null Pais and Nome "Portugal". Login expects PaisNome
    ''' "Portugal" and Pais "" from this row, while Ficha expects PaisNome Nothing.
    ''' </summary>
    Private Shared Function Terceiros() As DataTable
        Return Tabela("Conta:String,CodigoPostal:String,Pais:String,Nome:String", {"X1", "1000", Nothing, "Portugal"})
    End Function

    <Fact>
    Public Sub Login_E_LoginMassivo_ContaTerceirosECargos_SenhaErradaNada()
        ' The same responses and assertions run for both procedures, so Login and LoginMassivo
        ' must map the rows identically.
        For Each proc In {"Login2", "LoginMassivo"}
            ' Three result sets in order: the account, its third-party accounts, and its cargos.
            Responder(proc, Contas({"Username", "cli1", "Password", "pw", "Nome", "Cliente Um", "Email", Nothing, "PagamentoPortes", 3, "Particular", True,
                                    "HoraLimiteRecolha", #2026-01-01 17:30#}),
                      Terceiros(), Tabela("Cargo:String", {"Cliente"}, {"Admin"}))
            ' The lambda keeps the username, application and version fixed so that only the
            ' password varies between the two calls below.
            Dim entrar = If(proc = "Login2", New Func(Of String, clsUtilizadores)(Function(pw) dalUtilizadores.GetInstance().Login("cli1", pw, "Web", "2.1")),
                                             Function(pw) dalUtilizadores.GetInstance().LoginMassivo("cli1", pw, "Web", "2.1"))
            Dim u = entrar("pw")
            Recebeu(proc, "UserName", "cli1", "Password", "pw", "Aplicacao", "Web", "Versao", "2.1")
            ' PagamentoDespesasAlfandegarias is not set in the row, so it is DBNull and must map
            ' to 2. The null Email must map to "", and the given PagamentoPortes of 3 passes
            ' through.
            Assert.Equal(("Cliente Um", "", 3, 2, True), (u.Nome, u.Email, u.PagamentoPortes, u.PagamentoDespesasAlfandegarias, u.Particular))
            Assert.Equal(#2026-01-01 17:30#, u.HoraLimiteRecolha.Value)
            Dim conta = Assert.Single(u.ContasTerceiros)
            Assert.Equal(("X1", "", "Portugal"), (conta.Conta, conta.Pais, conta.PaisNome))
            ' Cargos keep the row order of the third result set.
            Assert.Equal({"Cliente", "Admin"}, u.Cargos)
            ' A password other than "pw" makes the call return Nothing.
            Assert.Null(entrar("errada"))
        Next
    End Sub

    <Fact>
    Public Sub AlterarPassword_ResetPassword_DevolvemAsLinhasAlteradas()
        ' The procedure's single returned row names cli1, and Alterar_Password for cli1 returns 1.
        Responder("Alterar_utilizador_password", Tabela("Username:String", {"cli1"}))
        Assert.Equal(1, dalUtilizadores.GetInstance().Alterar_Password("cli1", "velha", "nova"))
        ' Parameter names are case sensitive in Recebeu: password and oldpassword are lowercase
        ' here.
        Recebeu("Alterar_utilizador_password", "Username", "cli1", "password", "nova", "oldpassword", "velha")

        Responder("Reset_utilizador_password", Tabela("Username:String", {"cli1"}))
        ' Reset_Password for cli2 returns 0 while the returned row names cli1.
        Assert.Equal(0, dalUtilizadores.GetInstance().Reset_Password("cli2", "nova"))
        Recebeu("Reset_utilizador_password", "Username", "cli2", "password", "nova")
    End Sub

    ''' <summary>
    ''' Every list property is filled so that each XML parameter built by Inserir and Alterar has
    ''' content to check.
    ''' </summary>
    Private Shared Function ContaCompleta() As clsUtilizadores
        Return New clsUtilizadores With {
            .Username = "cli1", .Password = "pw", .Nome = "Cliente Um", .Email = "", .Desconto_Taxa_Combustivel = 5.5D, .PagamentoPortes = 2,
            .Entidade = Guid.Parse("6f9619ff-8b86-d011-b42d-00c04fc964ff"), .DeFerias = True,
            .Servicos = New List(Of clsClienteServico) From {New clsClienteServico With {.Servico = "24H"}, New clsClienteServico With {.Servico = "48H"}},
            .EmailQuantumView = New List(Of clsEmailQuantumView) From {New clsEmailQuantumView With {.Email = "a@b.pt", .Entregue = True}},
            .ContasTerceiros = New List(Of clsContaTerceiros) From {New clsContaTerceiros With {.Conta = "X1", .CodigoPostal = "1000", .Pais = "PT"}},
            .Contactos = New List(Of UtilizadorContacto) From {New UtilizadorContacto With {.Funcao = "F", .Nome = "Ana", .Ativo = True}},
            .Opcoes = New List(Of UtilizadorOpcao) From {New UtilizadorOpcao With {.Opcao = "VOL", .Valor = 12.5D}},
            .Permissoes = New List(Of PermissaoSistema) From {New PermissaoSistema With {.Permissao = 3}, New PermissaoSistema With {.Permissao = 7}},
            .DiasRecolha = New List(Of UtilizadorDiaRecolha) From {New UtilizadorDiaRecolha With {.Dia = 2}}}
    End Function

    <Fact>
    Public Sub Inserir_EnviaOsCamposEAsListasEmXML()
        dalUtilizadores.GetInstance().Inserir(ContaCompleta())
        ' The empty Email is sent as Nothing, and Notas, which was never set, is also sent as
        ' Nothing. The Emails XML adds Envio and Erro as False, and the Contactos XML writes empty
        ' EMAIL and TELEFONE elements.
        Dim c = Recebeu("Inserir_Utilizadores", "Username", "cli1", "Password", "pw", "Email", Nothing, "Desconto_Taxa_Combustivel", 5.5D,
                        "PagamentoPortes", 2, "Entidade", Guid.Parse("6f9619ff-8b86-d011-b42d-00c04fc964ff"), "DeFerias", True, "Notas", Nothing,
                        "Servicos", "<Servicos><Servico>24H</Servico><Servico>48H</Servico></Servicos>",
                        "EmailsQW", "<Emails><Email><Endereco>a@b.pt</Endereco><Entregue>True</Entregue><Envio>False</Envio><Erro>False</Erro></Email></Emails>",
                        "ContasTerceiros", "<CONTASTERCEIROS><CONTATERCEIROS><CONTA>X1</CONTA><CODIGOPOSTAL>1000</CODIGOPOSTAL><PAIS>PT</PAIS></CONTATERCEIROS></CONTASTERCEIROS>",
                        "Contactos", "<CONTACTOS><CONTACTO><FUNCAO>F</FUNCAO><NOME>Ana</NOME><EMAIL></EMAIL><TELEFONE></TELEFONE><ATIVO>True</ATIVO></CONTACTO></CONTACTOS>")
        ' Only the Dia element is pinned, which leaves the rest of the DiasRecolha XML
        ' unconstrained.
        Assert.Contains("<Dia>2</Dia>", CStr(c.Valor("DiasRecolha")))
        ' Inserir makes exactly one procedure call.
        Assert.Equal({"Inserir_Utilizadores"}, Procedimentos())

        dalUtilizadores.GetInstance().Inserir(New clsUtilizadores With {.Username = "cli2", .Servicos = New List(Of clsClienteServico)})
        ' An empty Servicos list is sent as Nothing, just like the unset Opcoes. The default
        ' PagamentoPortes of 0 is still sent as 0.
        Recebeu("Inserir_Utilizadores", "Username", "cli2", "Servicos", Nothing, "Opcoes", Nothing, "PagamentoPortes", 0)

        Dim conta = ContaCompleta()
        ' The ampersand and angle brackets only parse back unchanged if both Inserir and Alterar
        ' escape text when they build the XML.
        conta.Contactos(0).Nome = "Ana & Rui <loja>"
        conta.EmailQuantumView(0).Email = "a&b@c.pt"
        dalUtilizadores.GetInstance().Inserir(conta)
        dalUtilizadores.GetInstance().Alterar(conta, "op1")
        ' Each XML parameter is parsed from the recorded call of each procedure, so the assertions
        ' below run against both.
        For Each chamadaXML In {Chamada("Inserir_Utilizadores"), Chamada("Alterar_utilizador")}
            Assert.Equal("Ana & Rui <loja>", XElement.Parse(CStr(chamadaXML.Valor("Contactos"))).<CONTACTO>.<NOME>.Value)
            Assert.Equal("a&b@c.pt", XElement.Parse(CStr(chamadaXML.Valor("EmailsQW"))).<Email>.<Endereco>.Value)
        Next
    End Sub

    <Fact>
    Public Sub Alterar_OpcoesComPontoDecimalEPermissoes_Eliminar()
        ' A culture whose decimal separator is a comma proves that VALOR is written as 12.5
        ' whatever the current culture is.
        Dim cultura = CType(CultureInfo.InvariantCulture.Clone(), CultureInfo)
        cultura.NumberFormat.NumberDecimalSeparator = ","
        Dim antes = CultureInfo.CurrentCulture
        CultureInfo.CurrentCulture = cultura
        Try
            dalUtilizadores.GetInstance().Alterar(ContaCompleta(), "op1")
        Finally
            ' The original culture is restored even when Alterar throws, so later tests are not
            ' affected.
            CultureInfo.CurrentCulture = antes
        End Try
        ' Alterar sends the operator as Operador. It serialises Opcoes, Permissoes and Servicos
        ' with fixed element names.
        Recebeu("Alterar_utilizador", "Username", "cli1", "Operador", "op1", "Desconto_Taxa_Combustivel", 5.5D, "DeFerias", True,
                "Opcoes", "<OPCOES><OPCAO><OP>VOL</OP><VALOR>12.5</VALOR></OPCAO></OPCOES>",
                "Permissoes", "<Permissoes><Permissao>3</Permissao><Permissao>7</Permissao></Permissoes>",
                "Servicos", "<Servicos><Servico>24H</Servico><Servico>48H</Servico></Servicos>")
        Assert.Contains("<Dia>2</Dia>", CStr(Chamada("Alterar_utilizador").Valor("DiasRecolha")))

        dalUtilizadores.GetInstance().Alterar(New clsUtilizadores With {.Username = "cli2"}, Nothing)
        ' A null operator is sent as Nothing. An account with no lists sends Permissoes and
        ' ContasTerceiros as Nothing.
        Recebeu("Alterar_utilizador", "Permissoes", Nothing, "Operador", Nothing, "ContasTerceiros", Nothing)

        dalUtilizadores.GetInstance().Eliminar("cli1")
        Recebeu("Eliminar_Utilizador", "Username", "cli1")
        ' Calls are recorded in order: the two Alterar calls above, then Eliminar.
        Assert.Equal({"Alterar_utilizador", "Alterar_utilizador", "Eliminar_Utilizador"}, Procedimentos())
    End Sub

    <Fact>
    Public Sub ValidarFicha_GravarNotas_HoraLimiteRecolha()
        ' Only the contact fields, Particular and EtiquetaImpressao are set. NotificacaoSMS, which
        ' is left unset, must arrive as False.
        dalUtilizadores.GetInstance().ValidarFicha(New clsUtilizadores With {.Username = "cli1", .Nome = "N", .Contacto = "C", .Telefone = "T", .Morada = "M",
            .Pais = "PT", .Codigo_Postal = "1000", .Localidade = "L", .Email = "e@x.pt", .Particular = True, .EtiquetaImpressao = True})
        Recebeu("AtualizarFichaCliente", "Username", "cli1", "Pais", "PT", "Particular", True, "NotificacaoSMS", False, "EtiquetaImpressao", True)

        dalUtilizadores.GetInstance().GravarNotas("cli1", "notas", "op1")
        ' The username goes out under the parameter name Cliente here, and under Utilizador in the
        ' next procedure.
        Recebeu("GravarUtilizadorNotas", "Cliente", "cli1", "Notas", "notas", "Operador", "op1")

        dalUtilizadores.GetInstance().AlterarUtilizadorHoraLimiteRecolha("cli1", #2026-03-02 16:45#, "op1")
        Recebeu("AlterarUtilizadorHoraLimiteRecolha", "Utilizador", "cli1", "HoraLimiteRecolha", #2026-03-02 16:45#, "Operador", "op1")
    End Sub

    <Fact>
    Public Sub Ficha_ContaTerceirosEDiasRecolha_NulosPorOmissao_PesquisaNome()
        ' AgendamentoEntrega is Nothing, so it is DBNull and must map to False. The third result
        ' set holds the collection days 1 and 3.
        Responder("ver_Utilizador", Contas({"Username", "cli1", "Nome", "Cliente Um", "Desconto_Seguro_Nacional", 2.5D, "ContaSuspensa", True,
                                            "AgendamentoEntrega", Nothing, "DataEntrega", #2026-02-03#}),
                  Terceiros(), Tabela("Dia:Int32", {1}, {3}))
        Dim u = dalUtilizadores.GetInstance().Ficha("cli1")
        Recebeu("ver_Utilizador", "Username", "cli1")
        ' When the column is null, PagamentoPortes defaults to 1 in Ficha and
        ' PagamentoDespesasAlfandegarias defaults to 2.
        Assert.Equal(("Cliente Um", 2.5D, True, False, 1, 2), (u.Nome, u.Desconto_Seguro_Nacional, u.ContaSuspensa, u.AgendamentoEntrega, u.PagamentoPortes, u.PagamentoDespesasAlfandegarias))
        ' Null columns map in different ways: Cargo and Desconto_Taxa_Combustivel stay Nothing,
        ' while Filial and CTTExpressoCentro become "".
        Assert.Equal((Nothing, "", "", Nothing), (u.Cargo, u.Filial, u.CTTExpressoCentro, u.Desconto_Taxa_Combustivel))
        Assert.Equal(#2026-02-03#, u.DataEntrega.Value)
        ' Unlike Login, Ficha leaves PaisNome as Nothing for the same third-party row.
        Assert.Equal(("X1", "", Nothing), (u.ContasTerceiros(0).Conta, u.ContasTerceiros(0).Pais, u.ContasTerceiros(0).PaisNome))
        Assert.Equal({1, 3}, u.DiasRecolha.Select(Function(d) d.Dia))
        ' A username with no matching row gives Nothing.
        Assert.Null(dalUtilizadores.GetInstance().Ficha("outro"))

        ' Codigo keeps the casing passed in, "CLI1", while Nome comes from the cli1 account.
        Dim simples = dalUtilizadores.GetInstance().Pesquisa_Nome("CLI1")
        Assert.Equal(("CLI1", "Cliente Um"), (simples.Codigo, simples.Nome))
        Assert.Null(dalUtilizadores.GetInstance().Pesquisa_Nome("outro"))

        Responder("ver_Utilizador_Faturacao", Tabela("Conta_Faturacao:String,Nome:String", {"F1", "Faturado"}))
        Assert.Equal("Faturado", dalUtilizadores.GetInstance().Pesquisa_Nome_Conta_Faturacao("F1").Nome)
        Recebeu("ver_Utilizador_Faturacao", "Conta_Faturacao", "F1")
        ' An account code with no matching row gives Nothing.
        Assert.Null(dalUtilizadores.GetInstance().Pesquisa_Nome_Conta_Faturacao("F2"))
    End Sub

    <Fact>
    Public Sub FichaCompleta_ContaESeteListas_FichaTermosEAlertas()
        ' Eight result sets in order: the account, then Servicos, emails, third-party accounts,
        ' contactos, opcoes, collection days and permissoes.
        Responder("ver_Utilizador_Completo",
                  Tabela("Username:String,Nome:String,PagamentoPortes:Int32,Desconto_Taxa_Combustivel:Decimal,Entidade:Guid,SeguroNacionalData:DateTime,Visitado:Boolean",
                         {"cli1", "Cliente Um", 3, 1.5D, Guid.Empty, #2026-01-05#, True}),
                  Tabela("Servico:String", {"24H"}, {"48H"}),
                  Tabela("Email:String,Entregue:Boolean,Erro:Boolean", {"a@b.pt", True, False}),
                  Tabela("Conta:String,CodigoPostal:String,Pais:String", {"X1", "1000", "PT"}),
                  Tabela("Funcao:String,Nome:String,Ativo:Boolean", {"F", "Ana", True}),
                  Tabela("Opcao:String,Valor:Decimal", {"VOL", 12.5D}),
                  Tabela("Dia:Int32,HoraInicial:DateTime", {1, #1900-01-01 09:00#}, {2, Nothing}, {5, Nothing}),
                  Tabela("Permissao:Int32", {3}))
        Dim u = dalUtilizadores.GetInstance().FichaCompleta("cli1")
        Recebeu("ver_Utilizador_Completo", "Username", "cli1")
        Assert.Equal(("Cliente Um", 3, 1.5D, Guid.Empty, #2026-01-05#, True), (u.Nome, u.PagamentoPortes, u.Desconto_Taxa_Combustivel, u.Entidade, u.SeguroNacionalData, u.Visitado))
        Assert.Equal({"24H", "48H"}, u.Servicos.Select(Function(s) s.Servico))
        Assert.True(Assert.Single(u.EmailQuantumView).Entregue)
        Assert.Equal("1000", Assert.Single(u.ContasTerceiros).CodigoPostal)
        Assert.True(Assert.Single(u.Contactos).Ativo)
        Assert.Equal(12.5D, Assert.Single(u.Opcoes).Valor)
        ' HoraInicial keeps its full DateTime value, including the 1900-01-01 date part.
        Assert.Equal(#1900-01-01 09:00#, u.DiasRecolha(0).HoraInicial)
        Assert.Equal(3, Assert.Single(u.Permissoes).Permissao)
        Assert.Null(dalUtilizadores.GetInstance().FichaCompleta("outro"))

        ' Two rows for the same user differ only in Versao. They must fold into one object that
        ' holds both terms.
        Responder("getUtilizadorTermosAlertas", Tabela("Codigo:String,Username:String,Nome:String,Versao:String", {"cli1", "cli1", "Cliente Um", "3"}, {"cli1", "cli1", "Cliente Um", "4"}))
        Dim t = dalUtilizadores.GetInstance().FichaTermosEAlertas("cli1")
        Assert.Equal(("cli1", "Cliente Um"), (t.Username, t.Nome))
        Assert.Equal({"3", "4"}, t.TermosEAlertas.Select(Function(x) x.Versao))
        Assert.Null(dalUtilizadores.GetInstance().FichaTermosEAlertas("outro"))
    End Sub

    <Fact>
    Public Sub Lista_EmCacheAteMudarOTotalOuPassaremSessentaMinutos()
        ' Every Lista call reads the total first. ver_Utilizadores is reloaded only when that
        ' total differs from the cached list or the cache is older than sixty minutes.
        Responder("getTotalUtilizadores", Tabela("Total:Int32", {2}))
        Responder("ver_Utilizadores", Contas({"Username", "a", "PagamentoPortes", 3}, {"Username", "b", "Nome", Nothing}))
        ' A new instance starts with an empty cache, unlike the shared GetInstance.
        Dim dal As New dalUtilizadores()
        Dim lista = dal.Lista()
        ' Row b has no PagamentoPortes, so the mapping gives it 1.
        Assert.Equal({("a", 3), ("b", 1)}, lista.Select(Function(u) (u.Username, u.PagamentoPortes)))
        Dim cargas = Function() Procedimentos().Count(Function(p) p = "ver_Utilizadores")
        dal.Lista()
        Assert.Equal(1, cargas())

        Responder("getTotalUtilizadores", Tabela("Total:Int32", {3}))
        dal.Lista()
        ' The total changes from 2 to 3, which forces a second load.
        Assert.Equal(2, cargas())

        Responder("getTotalUtilizadores", Tabela("Total:Int32", {2}))
        dal.Lista()
        ' The total of 2 now matches the two cached rows, so nothing reloads. The total is
        ' therefore compared with the cached list and not with the previous total of 3.
        Assert.Equal(2, cargas())
        ' Moves the private DataUpdate field back 61 minutes through reflection. If that field is
        ' renamed, GetField returns Nothing and the SetValue call fails.
        Dim envelhecer = Sub() GetType(dalUtilizadores).GetField("DataUpdate", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(dal, Now.AddMinutes(-61))
        envelhecer()
        Assert.Equal(2, dal.Lista().Count)
        Assert.Equal(3, cargas())

        ' The cache is aged while vista is held. The first Lista call inside the loop reloads and
        ' resets the age, so the loop triggers only one more load.
        Dim vista = dal.Lista()
        envelhecer()
        Dim lidos As New List(Of String)
        For Each u In vista
            lidos.Add(u.Username)
            dal.Lista()
        Next
        ' Enumeration finishes with a and b. A reload that changed the List being enumerated would
        ' make For Each throw InvalidOperationException.
        Assert.Equal({"a", "b"}, lidos)
        Assert.Equal(4, cargas())
    End Sub

    <Fact>
    Public Sub ListasSimples_Pesquisas_Filial_FaturacaoConsolidada_Volumetria()
        ' The procedure returns an Estafeta row and a Cliente row. Only the row whose Cargo
        ' matches the requested cargo may come back.
        Responder("getUtilizadoresSimplesCargo", Tabela("Codigo:String,Nome:String,Cargo:String,Username:String,ContaSuspensa:Boolean",
                                                        {"e1", "Estafeta", "Estafeta", "e1", True}, {"c1", "Cliente", "Cliente", "c1", False}))
        Assert.Equal("Estafeta", Assert.Single(dalUtilizadores.GetInstance().ListaSimplesCargo("Estafeta", "")).Nome)
        ' An empty filial is sent as Nothing.
        Recebeu("getUtilizadoresSimplesCargo", "Cargo", "Estafeta", "Filial", Nothing)
        Dim u = Assert.Single(dalUtilizadores.GetInstance().ListaSimplesCargo2("Estafeta", "LX"))
        Assert.Equal(("e1", True), (u.Username, u.ContaSuspensa))
        Recebeu("getUtilizadoresSimplesCargo", "Filial", "LX")

        ' Null Nome and Filial map to Nothing, not "".
        Responder("ver_Estafetas_Ativos", Tabela("Username:String,Nome:String,ContaSuspensa:Boolean,Filial:String", {"e1", "Um", False, "LX"}, {"e2", Nothing, Nothing, Nothing}))
        Dim estafetas = dalUtilizadores.GetInstance().ListaEstafetasAtivos()
        Assert.Equal({("e1", "Um", "LX"), ("e2", Nothing, Nothing)}, estafetas.Select(Function(e) (e.Username, e.Nome, e.Filial)))

        Responder("pesquisaClientesPorNome", Tabela("Username:String,Nome:String", {Nothing, "cli"}, {"c2", "outro"}))
        ' Only the row whose Nome matches "cli" survives, and its null Username becomes a Codigo
        ' of Nothing.
        Dim achado = Assert.Single(dalUtilizadores.GetInstance().PesquisaClientesNome("cli"))
        Assert.Equal((Nothing, "cli"), (achado.Codigo, achado.Nome))
        Recebeu("pesquisaClientesPorNome", "Nome", "cli")

        ' The column here is spelled UserName, and its value fills Codigo.
        Responder("getListaClientesSimples", Tabela("UserName:String,Nome:String", {"c1", "Um"}, {"c2", "Dois"}))
        Assert.Equal({"c1", "c2"}, dalUtilizadores.GetInstance().listaClientesSimples().Select(Function(s) s.Codigo))

        Responder("getUsernameByFilial", Tabela("Login:String,Filial:String", {"c1", "LX"}, {"c2", "PO"}))
        ' Rows are filtered on the Filial column, so only c2 from PO remains.
        Assert.Equal({"c2"}, dalUtilizadores.GetInstance().ListaClientesFilia("PO"))

        Responder("getFaturacaoConsolidadeUsers", Tabela("Username:String", {"c1"}, {"c3"}))
        Assert.Equal({"c1", "c3"}, dalUtilizadores.GetInstance().getFaturacaoConsolidadeUsers())

        Responder("getUtilizadoresVolumetriaEmpresa", Tabela("Empresa:String,Servico:String,Volumetria:Decimal", {"E1", "24H", 200D}, {"E2", "24H", 250D}))
        ' Only the E1 row is kept, so its volumetria of 200 is returned rather than E2's 250.
        Assert.Equal(200D, Assert.Single(dalUtilizadores.GetInstance().ListaVolumetria("E1")).Volumetria)
    End Sub

    <Fact>
    Public Sub RegistarPedidoCliente_GuardaOHashEDevolveAPassword()
        ' The return value is the plain password, eight characters long.
        Dim password = dalUtilizadores.GetInstance().RegistarPedidoCliente("17", "C001", "LX")
        Assert.Equal(8, password.Length)
        ' Only Seguranca.Hash of the password with "SHA" is sent to the procedure, never the plain
        ' password.
        Recebeu("Alterar_Registo_Cliente", "ID", "17", "Codigo_Primavera", "C001", "Password", Seguranca.Hash(password, "SHA"), "Filial", "LX")
        ' A second request for the same client yields a different password.
        Assert.NotEqual(password, dalUtilizadores.GetInstance().RegistarPedidoCliente("17", "C001", "LX"))
    End Sub
End Class
