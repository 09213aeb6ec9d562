' Handles data access for user and client accounts through SQL Server stored procedures: account
' records, logins and passwords, price tables, quotes, terms and alerts, and several histories.
' GetInstance hands out one shared instance, and that instance's Lista method keeps the full
' account list cached in instance fields. The cache is refreshed when the database row count
' differs from it or when it is more than an hour old. Reads fill DataTable or DataSet objects and
' map rows either by hand, through carregar_Ficha, or through DALConn.getLista and getFicha, and
' many procedures return several result sets whose order the readers depend on. Inserir and
' Alterar flatten child collections into XML strings and send each save in its own transaction,
' while the other methods each open their own connection or go through DALConn.defaultDB, so no
' particular call order is needed.
Imports System.Data.SqlClient
Imports Classes
Imports Transportes.Global.Common.TextFormat

Public Class dalUtilizadores
    Inherits dalBase
    Private TotalUtilizadores As Integer
    ''' <summary>
    ''' Cache behind Lista, shared by every caller of the single instance. It is created on first
    ''' use and then replaced by each reload, never changed in place.
    ''' </summary>
    Private ListaUtilizadores As List(Of clsUtilizadores)
    ''' <summary>
    ''' Time of the last reload in Lista. Its default is Date.MinValue, and adding 60 minutes to
    ''' that still gives a time far in the past, so the age test alone would already force the first
    ''' load.
    ''' </summary>
    Private DataUpdate As Date
#Region "Singleton"
    ''' <summary>
    ''' The one instance that GetInstance returns. Lista's cache lives in instance fields, so every
    ''' caller that goes through GetInstance shares one cache. An object made with New
    ''' dalUtilizadores starts with its own empty cache instead.
    ''' </summary>
    Private Shared MinhaInstancia As dalUtilizadores

    ''' <summary>
    ''' Creates the instance on the first call and returns that same object on every later call.
    ''' Nothing in this class clears it, so the instance and its cached list last as long as the
    ''' process.
    ''' </summary>
    Public Shared Function GetInstance() As dalUtilizadores
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New dalUtilizadores
        End If

        Return MinhaInstancia
    End Function
#End Region

#Region "Geral"
    ''' <summary>
    ''' Asks the procedure of the same name for notices tied to a postal code, an origin country and
    ''' a locality. It returns the Extra column of every row as a string, in row order. A query with
    ''' no matching rows gives an empty list rather than Nothing.
    ''' </summary>
    Public Function getCarregarAvisoExtendAreaUtilizador(ByVal Codigo_Postal As String, ByVal PaisOrigem As String, ByVal Localidade As String) As List(Of String)
        Using cmdTable = New DataTable()
            Using conn = New SqlConnection(DAL.DALConn.StringCnn)
                conn.Open()
                Using da = New SqlDataAdapter("getCarregarAvisoExtendAreaUtilizador", conn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    ' A null or empty argument is sent as an empty string, so these three
                    ' parameters never reach the procedure as DBNull. For example, Localidade =
                    ' Nothing goes out as an empty string, the same as Localidade = "".
                    da.SelectCommand.Parameters.AddWithValue("@Codigo_Postal", If(String.IsNullOrEmpty(Codigo_Postal), "", Codigo_Postal))
                    da.SelectCommand.Parameters.AddWithValue("@PaisOrigem", If(String.IsNullOrEmpty(PaisOrigem), "", PaisOrigem))
                    da.SelectCommand.Parameters.AddWithValue("@Localidade", If(String.IsNullOrEmpty(Localidade), "", Localidade))
                    da.Fill(cmdTable)
                End Using
                conn.Close()
            End Using
            If Not cmdTable Is Nothing Then
                ' Each Extra value is cast to a character array and rebuilt as a String. A DBNull
                ' in that column makes the cast throw InvalidCastException, so the procedure has
                ' to return a value in every row.
                Return cmdTable.Rows.Cast(Of Object)().Select(Function(x) New String(CType(x("Extra"), Char()))).ToList
            End If
        End Using
        Return Nothing
    End Function
#End Region

#Region "Privado"
    ''' <summary>
    ''' Maps one row of ver_Utilizadores or ver_Utilizador into a clsUtilizadores. Lista calls it
    ''' for every row and Ficha for the first row only. Every column named here must be present in
    ''' the row, because DataRow throws ArgumentException for an unknown column name, so a procedure
    ''' that drops a column breaks both callers. Null handling differs by line: the IIf lines turn
    ''' DBNull into Nothing, while the later If lines supply empty strings, False, or the fixed
    ''' numbers 1 and 2.
    ''' </summary>
    Private Function carregar_Ficha(ByRef dados As DataRow) As clsUtilizadores
        Dim tmpUser As New clsUtilizadores
        ' IIf evaluates both branches before it chooses one, which costs nothing here because each
        ' branch is only a column read. When Nothing is assigned to a property with a value type,
        ' the property gets that type's default value.
        tmpUser.Username = IIf(dados("Username") Is DBNull.Value, Nothing, dados("Username"))
        tmpUser.Nome = IIf(dados("Nome") Is DBNull.Value, Nothing, dados("Nome"))
        tmpUser.Cargo = IIf(dados("Cargo") Is DBNull.Value, Nothing, dados("Cargo"))
        tmpUser.Email = IIf(dados("Email") Is DBNull.Value, Nothing, dados("Email"))
        tmpUser.Contacto = IIf(dados("Contacto") Is DBNull.Value, Nothing, dados("Contacto"))
        tmpUser.Telefone = IIf(dados("Telefone") Is DBNull.Value, Nothing, dados("Telefone"))
        tmpUser.Morada = IIf(dados("Morada") Is DBNull.Value, Nothing, dados("Morada"))
        tmpUser.Codigo_Postal = IIf(dados("Codigo_Postal") Is DBNull.Value, Nothing, dados("Codigo_Postal"))
        tmpUser.Localidade = IIf(dados("Localidade") Is DBNull.Value, Nothing, dados("Localidade"))
        tmpUser.Pais = IIf(dados("Pais") Is DBNull.Value, Nothing, dados("Pais"))
        tmpUser.Desconto_Taxa_Combustivel = IIf(dados("Desconto_Taxa_Combustivel") Is DBNull.Value, Nothing, dados("Desconto_Taxa_Combustivel"))
        tmpUser.Desconto_Contra_Reembolso_Nacional = IIf(dados("Desconto_Contra_Reembolso_Nacional") Is DBNull.Value, Nothing, dados("Desconto_Contra_Reembolso_Nacional"))
        tmpUser.Desconto_Contra_Reembolso_Internacional = IIf(dados("Desconto_Contra_Reembolso_Internacional") Is DBNull.Value, Nothing, dados("Desconto_Contra_Reembolso_Internacional"))
        tmpUser.Desconto_Seguro_Nacional = IIf(dados("Desconto_Seguro_Nacional") Is DBNull.Value, Nothing, dados("Desconto_Seguro_Nacional"))
        tmpUser.Desconto_Seguro_Internacional = IIf(dados("Desconto_Seguro_Internacional") Is DBNull.Value, Nothing, dados("Desconto_Seguro_Internacional"))
        tmpUser.NIF = IIf(dados("NIF") Is DBNull.Value, Nothing, dados("NIF"))
        tmpUser.Conta_Faturacao = IIf(dados("Conta_Faturacao") Is DBNull.Value, Nothing, dados("Conta_Faturacao"))
        tmpUser.UPS_Conta = IIf(dados("UPS_Conta") Is DBNull.Value, Nothing, dados("UPS_Conta"))
        tmpUser.UPS_User = IIf(dados("UPS_User") Is DBNull.Value, Nothing, dados("UPS_User"))
        tmpUser.UPS_Pass = IIf(dados("UPS_Pass") Is DBNull.Value, Nothing, dados("UPS_Pass"))
        ' This first Filial assignment is overwritten further down, so its Nothing default never
        ' survives.
        tmpUser.Filial = IIf(dados("Filial") Is DBNull.Value, Nothing, dados("Filial"))
        tmpUser.EmailsValidacaoPackingList = IIf(dados("EmailsValidacaoPackingList") Is DBNull.Value, Nothing, dados("EmailsValidacaoPackingList"))
        tmpUser.AgenciaEnvialia = IIf(dados("AgenciaEnvialia") Is DBNull.Value, Nothing, dados("AgenciaEnvialia"))
        tmpUser.AgenciaTipsa = IIf(dados("AgenciaTipsa") Is DBNull.Value, Nothing, dados("AgenciaTipsa"))
        tmpUser.AgenciaSV = IIf(dados("AgenciaSV") Is DBNull.Value, Nothing, dados("AgenciaSV"))
        tmpUser.ExportacaoAutomatica = IIf(dados("ExportacaoAutomatica") Is DBNull.Value, Nothing, dados("ExportacaoAutomatica"))
        tmpUser.ContaSuspensa = IIf(dados("ContaSuspensa") Is DBNull.Value, Nothing, dados("ContaSuspensa"))
        tmpUser.ContaTerceiros = If(dados("ContaTerceiros") Is DBNull.Value, "", dados("ContaTerceiros"))
        ' On DBNull, PagamentoPortes defaults to 1 and PagamentoDespesasAlfandegarias to 2. Login
        ' and LoginMassivo apply the same two defaults, so a change to either default has to be
        ' made in all three places.
        tmpUser.PagamentoPortes = If(dados("PagamentoPortes") Is DBNull.Value, 1, dados("PagamentoPortes"))
        tmpUser.PagamentoDespesasAlfandegarias = If(dados("PagamentoDespesasAlfandegarias") Is DBNull.Value, 2, dados("PagamentoDespesasAlfandegarias"))
        tmpUser.PagamentoDespesasAlfandegariasConta = If(dados("PagamentoDespesasAlfandegariasConta") Is DBNull.Value, "", dados("PagamentoDespesasAlfandegariasConta"))
        ' Filial is assigned a second time, and this later value is the one that stays, so a
        ' DBNull Filial ends as an empty string rather than Nothing.
        tmpUser.Filial = If(dados("Filial") Is DBNull.Value, "", dados("Filial"))
        ' The boolean settings from here down default to False on DBNull, so an account with no
        ' stored value acts as if the option were off.
        tmpUser.AtualizarDados = If(dados("AtualizarDados") Is DBNull.Value, False, dados("AtualizarDados"))
        tmpUser.AgendamentoEntrega = If(dados("AgendamentoEntrega") Is DBNull.Value, False, dados("AgendamentoEntrega"))
        tmpUser.CTTExpressoCentro = If(dados("CTTExpressoCentro") Is DBNull.Value, "", dados("CTTExpressoCentro"))
        tmpUser.FaturacaoConsolidada = If(dados("FaturacaoConsolidada") Is DBNull.Value, False, dados("FaturacaoConsolidada"))
        ' RotaRecolha, RotaEntrega, DataEntrega and HoraLimiteRecolha take Nothing on DBNull,
        ' which leaves a value-type property at its default. For a Date property that default is
        ' Date.MinValue.
        tmpUser.RotaRecolha = If(dados("RotaRecolha") Is DBNull.Value, Nothing, dados("RotaRecolha"))
        tmpUser.RotaEntrega = If(dados("RotaEntrega") Is DBNull.Value, Nothing, dados("RotaEntrega"))
        tmpUser.DataEntrega = If(dados("DataEntrega") Is DBNull.Value, Nothing, dados("DataEntrega"))
        tmpUser.RecolhaFema = If(dados("RecolhaFema") Is DBNull.Value, False, dados("RecolhaFema"))
        tmpUser.AgendamentoRecolha = If(dados("AgendamentoRecolha") Is DBNull.Value, False, dados("AgendamentoRecolha"))
        tmpUser.HoraLimiteRecolha = If(dados("HoraLimiteRecolha") Is DBNull.Value, Nothing, dados("HoraLimiteRecolha"))
        tmpUser.PagamentoAto = If(dados("PagamentoAto") Is DBNull.Value, False, dados("PagamentoAto"))
        tmpUser.Particular = If(dados("Particular") Is DBNull.Value, False, dados("Particular"))
        tmpUser.NotificacaoEmail = If(dados("NotificacaoEmail") Is DBNull.Value, False, dados("NotificacaoEmail"))
        tmpUser.NotificacaoSMS = If(dados("NotificacaoSMS") Is DBNull.Value, False, dados("NotificacaoSMS"))
        tmpUser.NotificacaoTelefone = If(dados("NotificacaoTelefone") Is DBNull.Value, False, dados("NotificacaoTelefone"))
        tmpUser.DeFerias = If(dados("DeFerias") Is DBNull.Value, False, dados("DeFerias"))
        tmpUser.Cotacao = If(dados("Cotacao") Is DBNull.Value, False, dados("Cotacao"))
        tmpUser.EtiquetaImpressao = If(dados("EtiquetaImpressao") Is DBNull.Value, False, dados("EtiquetaImpressao"))


        Return tmpUser
    End Function
#End Region

#Region "Lista"

    ''' <summary>
    ''' Creates an account through Inserir_Utilizadores. Scalar properties go through NullValueDB,
    ''' and five child collections are sent as XML strings built in place. The whole call runs in
    ''' one transaction that is committed only after ExecuteNonQuery returns. If the procedure
    ''' raises an error, the transaction is disposed without a commit and SQL Server rolls the work
    ''' back. Lista's cache is not touched here, but the new account appears on the next Lista call
    ''' because the row count no longer matches.
    ''' </summary>
    Public Sub Inserir(umUtilizador As clsUtilizadores)
        Using conn As SqlConnection = New SqlConnection(DAL.DALConn.StringCnn)
            conn.Open()
            Using tr As SqlTransaction = conn.BeginTransaction
                Using cm As New SqlClient.SqlCommand("Inserir_Utilizadores", conn, tr)
                    cm.CommandType = CommandType.StoredProcedure
                    ' Parameters are bound to the stored procedure by name, so each name here must
                    ' match a parameter that Inserir_Utilizadores declares. NullValueDB supplies
                    ' the null form when a property has no value.
                    cm.Parameters.AddWithValue("@Username", DAL.DALConn.NullValueDB(umUtilizador.Username))
                    cm.Parameters.AddWithValue("@Password", DAL.DALConn.NullValueDB(umUtilizador.Password))
                    cm.Parameters.AddWithValue("@Nome", DAL.DALConn.NullValueDB(umUtilizador.Nome))
                    cm.Parameters.AddWithValue("@Cargo", DAL.DALConn.NullValueDB(umUtilizador.Cargo))
                    cm.Parameters.AddWithValue("@Email", DAL.DALConn.NullValueDB(umUtilizador.Email))
                    cm.Parameters.AddWithValue("@Contacto", DAL.DALConn.NullValueDB(umUtilizador.Contacto))
                    cm.Parameters.AddWithValue("@Telefone", DAL.DALConn.NullValueDB(umUtilizador.Telefone))
                    cm.Parameters.AddWithValue("@Morada", DAL.DALConn.NullValueDB(umUtilizador.Morada))
                    cm.Parameters.AddWithValue("@Codigo_Postal", DAL.DALConn.NullValueDB(umUtilizador.Codigo_Postal))
                    cm.Parameters.AddWithValue("@Localidade", DAL.DALConn.NullValueDB(umUtilizador.Localidade))
                    cm.Parameters.AddWithValue("@Pais", DAL.DALConn.NullValueDB(umUtilizador.Pais))
                    cm.Parameters.AddWithValue("@Desconto_Taxa_Combustivel", DAL.DALConn.NullValueDB(umUtilizador.Desconto_Taxa_Combustivel))
                    cm.Parameters.AddWithValue("@Desconto_Contra_Reembolso_Nacional", DAL.DALConn.NullValueDB(umUtilizador.Desconto_Contra_Reembolso_Nacional))
                    cm.Parameters.AddWithValue("@Desconto_Contra_Reembolso_Internacional", DAL.DALConn.NullValueDB(umUtilizador.Desconto_Contra_Reembolso_Internacional))
                    cm.Parameters.AddWithValue("@Desconto_Seguro_Nacional", DAL.DALConn.NullValueDB(umUtilizador.Desconto_Seguro_Nacional))
                    cm.Parameters.AddWithValue("@Desconto_Seguro_Internacional", DAL.DALConn.NullValueDB(umUtilizador.Desconto_Seguro_Internacional))
                    cm.Parameters.AddWithValue("@NIF", DAL.DALConn.NullValueDB(umUtilizador.NIF))
                    cm.Parameters.AddWithValue("@Conta_Faturacao", DAL.DALConn.NullValueDB(umUtilizador.Conta_Faturacao))
                    cm.Parameters.AddWithValue("@UPS_Conta", DAL.DALConn.NullValueDB(umUtilizador.UPS_Conta))
                    cm.Parameters.AddWithValue("@UPS_User", DAL.DALConn.NullValueDB(umUtilizador.UPS_User))
                    cm.Parameters.AddWithValue("@UPS_Pass", DAL.DALConn.NullValueDB(umUtilizador.UPS_Pass))
                    cm.Parameters.AddWithValue("@SeguroNacionalData", DAL.DALConn.NullValueDB(umUtilizador.SeguroNacionalData))
                    cm.Parameters.AddWithValue("@SeguroInternacionalData", DAL.DALConn.NullValueDB(umUtilizador.SeguroInternacionalData))
                    cm.Parameters.AddWithValue("@PagamentoPortes", DAL.DALConn.NullValueDB(umUtilizador.PagamentoPortes))
                    cm.Parameters.AddWithValue("@ContaTerceiros", DAL.DALConn.NullValueDB(umUtilizador.ContaTerceiros))

                    ' Each collection is flattened only when it exists and has at least one
                    ' element. Otherwise the variable stays an empty string, and that string is
                    ' what reaches NullValueDB. For example, services X and Y give
                    ' <Servicos><Servico>X</Servico><Servico>Y</Servico></Servicos>: the values
                    ' are joined on the closing-then-opening tag pair and the result is wrapped in
                    ' the outer tags.
                    Dim ldcSXMLServicos = ""
                    If Not umUtilizador.Servicos Is Nothing AndAlso umUtilizador.Servicos.Count > 0 Then
                        ldcSXMLServicos = "<Servicos><Servico>" &
                                                String.Join("</Servico><Servico>", umUtilizador.Servicos.Select(Function(x) x.Servico).ToArray) &
                                            "</Servico></Servicos>"
                    End If
                    cm.Parameters.AddWithValue("@Servicos", DAL.DALConn.NullValueDB(ldcSXMLServicos))

                    Dim ldcSXMLEmailsQW = ""
                    If Not umUtilizador.EmailQuantumView Is Nothing AndAlso umUtilizador.EmailQuantumView.Count > 0 Then
                        ' One Email element per entry, with Endereco, Entregue, Envio and Erro
                        ' children. The flags appear in their ToString form, the address escaped
                        ' for XML under Endereco even though the property is Email.
                        ldcSXMLEmailsQW = "<Emails><Email>" &
                                                String.Join("</Email><Email>", umUtilizador.EmailQuantumView.Select(Function(x) $"<Endereco>{System.Security.SecurityElement.Escape(x.Email)}</Endereco><Entregue>{x.Entregue}</Entregue><Envio>{x.Envio}</Envio><Erro>{x.Erro}</Erro>").ToArray) &
                                            "</Email></Emails>"
                    End If
                    cm.Parameters.AddWithValue("@EmailsQW", DAL.DALConn.NullValueDB(ldcSXMLEmailsQW))

                    ' Each third-party account becomes a CONTATERCEIROS element with CONTA,
                    ' CODIGOPOSTAL and PAIS children. These values are written in their ToString
                    ' form without going through SecurityElement.Escape.
                    Dim ldcSXMLContasTerceiros = ""
                    If Not umUtilizador.ContasTerceiros Is Nothing AndAlso umUtilizador.ContasTerceiros.Count > 0 Then
                        ldcSXMLContasTerceiros = "<CONTASTERCEIROS><CONTATERCEIROS>" &
                                                String.Join("</CONTATERCEIROS><CONTATERCEIROS>", umUtilizador.ContasTerceiros.Select(Function(x) $"<CONTA>{x.Conta}</CONTA><CODIGOPOSTAL>{x.CodigoPostal}</CODIGOPOSTAL><PAIS>{x.Pais}</PAIS>").ToArray) &
                                            "</CONTATERCEIROS></CONTASTERCEIROS>"
                    End If
                    cm.Parameters.AddWithValue("@ContasTerceiros", DAL.DALConn.NullValueDB(ldcSXMLContasTerceiros))
                    cm.Parameters.AddWithValue("@Filial", DAL.DALConn.NullValueDB(umUtilizador.Filial))
                    cm.Parameters.AddWithValue("@EmailsValidacaoPackingList", DAL.DALConn.NullValueDB(umUtilizador.EmailsValidacaoPackingList))
                    cm.Parameters.AddWithValue("@AgenciaEnvialia", DAL.DALConn.NullValueDB(umUtilizador.AgenciaEnvialia))
                    cm.Parameters.AddWithValue("@AgenciaTipsa", DAL.DALConn.NullValueDB(umUtilizador.AgenciaTipsa))
                    cm.Parameters.AddWithValue("@AgenciaSV", DAL.DALConn.NullValueDB(umUtilizador.AgenciaSV))
                    cm.Parameters.AddWithValue("@ExportacaoAutomatica", DAL.DALConn.NullValueDB(umUtilizador.ExportacaoAutomatica))

                    cm.Parameters.AddWithValue("@Notas", DAL.DALConn.NullValueDB(umUtilizador.Notas))

                    ' Each contact's Funcao, Nome, Email and Telefone pass through
                    ' SecurityElement.Escape, so a name such as A & B is written as A &amp; B,
                    ' while ATIVO is written in its ToString form. The upper-case element names
                    ' must match the ones the procedure reads.
                    Dim ldcSXMLContactos = ""
                    If Not umUtilizador.Contactos Is Nothing AndAlso umUtilizador.Contactos.Count > 0 Then
                        ldcSXMLContactos = "<CONTACTOS><CONTACTO>" &
                                                String.Join("</CONTACTO><CONTACTO>", umUtilizador.Contactos.Select(Function(x) $"<FUNCAO>{System.Security.SecurityElement.Escape(x.Funcao)}</FUNCAO><NOME>{System.Security.SecurityElement.Escape(x.Nome)}</NOME><EMAIL>{System.Security.SecurityElement.Escape(x.Email)}</EMAIL><TELEFONE>{System.Security.SecurityElement.Escape(x.Telefone)}</TELEFONE><ATIVO>{x.Ativo}</ATIVO>").ToArray) &
                                            "</CONTACTO></CONTACTOS>"
                    End If
                    cm.Parameters.AddWithValue("@Contactos", DAL.DALConn.NullValueDB(ldcSXMLContactos))

                    cm.Parameters.AddWithValue("@PagamentoDespesasAlfandegarias", DAL.DALConn.NullValueDB(umUtilizador.PagamentoDespesasAlfandegarias))
                    cm.Parameters.AddWithValue("@PagamentoDespesasAlfandegariasConta", DAL.DALConn.NullValueDB(umUtilizador.PagamentoDespesasAlfandegariasConta))

                    ' Option values are written with a period as the decimal separator, whatever
                    ' the thread culture. Under a culture that prints 2.5 as 2,5, Replace turns
                    ' the text back into 2.5. Replace acts on every comma in the value text, not
                    ' just a decimal one.
                    Dim ldcSXMLOpcoes = ""
                    If Not umUtilizador.Opcoes Is Nothing AndAlso umUtilizador.Opcoes.Count > 0 Then
                        ldcSXMLOpcoes = "<OPCOES><OPCAO>" &
                                                String.Join("</OPCAO><OPCAO>", umUtilizador.Opcoes.Select(Function(x) $"<OP>{x.Opcao}</OP><VALOR>{x.Valor.ToString.Replace(",", ".")}</VALOR>").ToArray) &
                                            "</OPCAO></OPCOES>"
                    End If
                    cm.Parameters.AddWithValue("@Opcoes", DAL.DALConn.NullValueDB(ldcSXMLOpcoes))

                    cm.Parameters.AddWithValue("@Entidade", DAL.DALConn.NullValueDB(umUtilizador.Entidade))
                    cm.Parameters.AddWithValue("@GoExpressConta", DAL.DALConn.NullValueDB(umUtilizador.GoExpressConta))
                    cm.Parameters.AddWithValue("@RedurConta", DAL.DALConn.NullValueDB(umUtilizador.RedurConta))
                    cm.Parameters.AddWithValue("@CTTExpressoConta", DAL.DALConn.NullValueDB(umUtilizador.CTTExpressoConta))
                    cm.Parameters.AddWithValue("@ModeloEntradaCaixas", DAL.DALConn.NullValueDB(umUtilizador.ModeloEntradaCaixas))
                    cm.Parameters.AddWithValue("@CTTExpressoCentro", DAL.DALConn.NullValueDB(umUtilizador.CTTExpressoCentro))
                    cm.Parameters.AddWithValue("@FaturacaoConsolidada", DAL.DALConn.NullValueDB(umUtilizador.FaturacaoConsolidada))
                    cm.Parameters.AddWithValue("@RotaRecolha", DAL.DALConn.NullValueDB(umUtilizador.RotaRecolha))
                    cm.Parameters.AddWithValue("@RotaEntrega", DAL.DALConn.NullValueDB(umUtilizador.RotaEntrega))
                    cm.Parameters.AddWithValue("@DataEntrega", DAL.DALConn.NullValueDB(umUtilizador.DataEntrega))
                    cm.Parameters.AddWithValue("@AgendamentoRecolha", DAL.DALConn.NullValueDB(umUtilizador.AgendamentoRecolha))
                    ' DiasRecolha is serialized by TextFormatHelper.SerializeObject instead of
                    ' going through NullValueDB. The procedure therefore gets whatever text that
                    ' helper produces, even when the collection is empty or missing.
                    cm.Parameters.AddWithValue("@DiasRecolha", TextFormatHelper.SerializeObject(umUtilizador.DiasRecolha))
                    cm.Parameters.AddWithValue("@EnvioDACsEmails", DAL.DALConn.NullValueDB(umUtilizador.EnvioDACsEmails))

                    cm.Parameters.AddWithValue("@DeFerias", DAL.DALConn.NullValueDB(umUtilizador.DeFerias))

                    cm.ExecuteNonQuery()
                End Using
                tr.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Deletes an account through Eliminar_Utilizador using the shared defaultDB object rather than
    ''' a SqlConnection of its own, and opens no explicit transaction. Lista drops the account on
    ''' its next call, because the count then differs.
    ''' </summary>
    Public Sub Eliminar(ByVal Username As String)
        Using cmd = DALConn.defaultDB.GetStoredProcCommand("Eliminar_Utilizador")
            DALConn.defaultDB.AddInParameter(cmd, "Username", DbType.String, Username)
            DALConn.defaultDB.ExecuteNonQuery(cmd)
        End Using
    End Sub

    ''' <summary>
    ''' Updates an account through Alterar_utilizador, using the same single-transaction pattern as
    ''' Inserir. It sends more fields than Inserir, among them suspension, visit, logistics and
    ''' permission data, plus the Operador making the change. Because the account count does not
    ''' change, Lista can go on returning the old record until its hour is up. For example, after a
    ''' reload at 10:00, an edit made at 10:10 shows in Lista only from 11:00.
    ''' </summary>
    Public Sub Alterar(umUtilizador As clsUtilizadores, Operador As String)
        Using conn As SqlConnection = New SqlConnection(DAL.DALConn.StringCnn)
            conn.Open()
            Using tr As SqlTransaction = conn.BeginTransaction
                Using cm As New SqlClient.SqlCommand("Alterar_utilizador", conn, tr)
                    cm.CommandType = CommandType.StoredProcedure
                    cm.Parameters.AddWithValue("@Username", DAL.DALConn.NullValueDB(umUtilizador.Username))
                    cm.Parameters.AddWithValue("@Nome", DAL.DALConn.NullValueDB(umUtilizador.Nome))
                    cm.Parameters.AddWithValue("@Cargo", DAL.DALConn.NullValueDB(umUtilizador.Cargo))
                    cm.Parameters.AddWithValue("@Email", DAL.DALConn.NullValueDB(umUtilizador.Email))
                    cm.Parameters.AddWithValue("@Contacto", DAL.DALConn.NullValueDB(umUtilizador.Contacto))
                    cm.Parameters.AddWithValue("@Telefone", DAL.DALConn.NullValueDB(umUtilizador.Telefone))
                    cm.Parameters.AddWithValue("@Morada", DAL.DALConn.NullValueDB(umUtilizador.Morada))
                    cm.Parameters.AddWithValue("@Codigo_Postal", DAL.DALConn.NullValueDB(umUtilizador.Codigo_Postal))
                    cm.Parameters.AddWithValue("@Localidade", DAL.DALConn.NullValueDB(umUtilizador.Localidade))
                    cm.Parameters.AddWithValue("@Pais", DAL.DALConn.NullValueDB(umUtilizador.Pais))
                    cm.Parameters.AddWithValue("@Desconto_Taxa_Combustivel", DAL.DALConn.NullValueDB(umUtilizador.Desconto_Taxa_Combustivel))
                    cm.Parameters.AddWithValue("@Desconto_Contra_Reembolso_Nacional", DAL.DALConn.NullValueDB(umUtilizador.Desconto_Contra_Reembolso_Nacional))
                    cm.Parameters.AddWithValue("@Desconto_Contra_Reembolso_Internacional", DAL.DALConn.NullValueDB(umUtilizador.Desconto_Contra_Reembolso_Internacional))
                    cm.Parameters.AddWithValue("@Desconto_Seguro_Nacional", DAL.DALConn.NullValueDB(umUtilizador.Desconto_Seguro_Nacional))
                    cm.Parameters.AddWithValue("@Desconto_Seguro_Internacional", DAL.DALConn.NullValueDB(umUtilizador.Desconto_Seguro_Internacional))
                    cm.Parameters.AddWithValue("@NIF", DAL.DALConn.NullValueDB(umUtilizador.NIF))
                    cm.Parameters.AddWithValue("@Conta_Faturacao", DAL.DALConn.NullValueDB(umUtilizador.Conta_Faturacao))
                    cm.Parameters.AddWithValue("@UPS_Conta", DAL.DALConn.NullValueDB(umUtilizador.UPS_Conta))
                    cm.Parameters.AddWithValue("@UPS_User", DAL.DALConn.NullValueDB(umUtilizador.UPS_User))
                    cm.Parameters.AddWithValue("@UPS_Pass", DAL.DALConn.NullValueDB(umUtilizador.UPS_Pass))
                    cm.Parameters.AddWithValue("@SeguroNacionalData", DAL.DALConn.NullValueDB(umUtilizador.SeguroNacionalData))
                    cm.Parameters.AddWithValue("@SeguroInternacionalData", DAL.DALConn.NullValueDB(umUtilizador.SeguroInternacionalData))

                    ' The XML built here has the same shape as in Inserir. Each method builds its
                    ' own copy, so a layout change has to be made in both methods and in both
                    ' procedures.
                    Dim ldcSXMLServicos = ""
                    If Not umUtilizador.Servicos Is Nothing AndAlso umUtilizador.Servicos.Count > 0 Then
                        ldcSXMLServicos = "<Servicos><Servico>" &
                                                String.Join("</Servico><Servico>", umUtilizador.Servicos.Select(Function(x) x.Servico).ToArray) &
                                            "</Servico></Servicos>"
                    End If
                    cm.Parameters.AddWithValue("@Servicos", DAL.DALConn.NullValueDB(ldcSXMLServicos))

                    Dim ldcSXMLEmailsQW = ""
                    If Not umUtilizador.EmailQuantumView Is Nothing AndAlso umUtilizador.EmailQuantumView.Count > 0 Then
                        ldcSXMLEmailsQW = "<Emails><Email>" &
                                                String.Join("</Email><Email>", umUtilizador.EmailQuantumView.Select(Function(x) $"<Endereco>{System.Security.SecurityElement.Escape(x.Email)}</Endereco><Entregue>{x.Entregue}</Entregue><Envio>{x.Envio}</Envio><Erro>{x.Erro}</Erro>").ToArray) &
                                            "</Email></Emails>"
                    End If
                    cm.Parameters.AddWithValue("@EmailsQW", DAL.DALConn.NullValueDB(ldcSXMLEmailsQW))

                    cm.Parameters.AddWithValue("@PagamentoPortes", DAL.DALConn.NullValueDB(umUtilizador.PagamentoPortes))
                    cm.Parameters.AddWithValue("@ContaTerceiros", DAL.DALConn.NullValueDB(umUtilizador.ContaTerceiros))

                    Dim ldcSXMLContasTerceiros = ""
                    If Not umUtilizador.ContasTerceiros Is Nothing AndAlso umUtilizador.ContasTerceiros.Count > 0 Then
                        ldcSXMLContasTerceiros = "<CONTASTERCEIROS><CONTATERCEIROS>" &
                                                String.Join("</CONTATERCEIROS><CONTATERCEIROS>", umUtilizador.ContasTerceiros.Select(Function(x) $"<CONTA>{x.Conta}</CONTA><CODIGOPOSTAL>{x.CodigoPostal}</CODIGOPOSTAL><PAIS>{x.Pais}</PAIS>").ToArray) &
                                            "</CONTATERCEIROS></CONTASTERCEIROS>"
                    End If
                    cm.Parameters.AddWithValue("@ContasTerceiros", DAL.DALConn.NullValueDB(ldcSXMLContasTerceiros))

                    ' Suspension state and reason are sent together on every update, so leaving
                    ' MotivoSuspensao empty sends its null form even when ContaSuspensa is set.
                    cm.Parameters.AddWithValue("@ContaSuspensa", DAL.DALConn.NullValueDB(umUtilizador.ContaSuspensa))
                    cm.Parameters.AddWithValue("@MotivoSuspensao", DAL.DALConn.NullValueDB(umUtilizador.MotivoSuspensao))
                    cm.Parameters.AddWithValue("@EntregaRecolhaMorada", DAL.DALConn.NullValueDB(umUtilizador.EntregaRecolhaMorada))
                    cm.Parameters.AddWithValue("@Filial", DAL.DALConn.NullValueDB(umUtilizador.Filial))
                    cm.Parameters.AddWithValue("@EmailsValidacaoPackingList", DAL.DALConn.NullValueDB(umUtilizador.EmailsValidacaoPackingList))
                    cm.Parameters.AddWithValue("@AgenciaEnvialia", DAL.DALConn.NullValueDB(umUtilizador.AgenciaEnvialia))
                    cm.Parameters.AddWithValue("@AgenciaTipsa", DAL.DALConn.NullValueDB(umUtilizador.AgenciaTipsa))
                    cm.Parameters.AddWithValue("@AgenciaSV", DAL.DALConn.NullValueDB(umUtilizador.AgenciaSV))
                    cm.Parameters.AddWithValue("@ExportacaoAutomatica", DAL.DALConn.NullValueDB(umUtilizador.ExportacaoAutomatica))

                    cm.Parameters.AddWithValue("@Notas", DAL.DALConn.NullValueDB(umUtilizador.Notas))

                    Dim ldcSXMLContactos = ""
                    If Not umUtilizador.Contactos Is Nothing AndAlso umUtilizador.Contactos.Count > 0 Then
                        ldcSXMLContactos = "<CONTACTOS><CONTACTO>" &
                                                String.Join("</CONTACTO><CONTACTO>", umUtilizador.Contactos.Select(Function(x) $"<FUNCAO>{System.Security.SecurityElement.Escape(x.Funcao)}</FUNCAO><NOME>{System.Security.SecurityElement.Escape(x.Nome)}</NOME><EMAIL>{System.Security.SecurityElement.Escape(x.Email)}</EMAIL><TELEFONE>{System.Security.SecurityElement.Escape(x.Telefone)}</TELEFONE><ATIVO>{x.Ativo}</ATIVO>").ToArray) &
                                            "</CONTACTO></CONTACTOS>"
                    End If
                    cm.Parameters.AddWithValue("@Contactos", DAL.DALConn.NullValueDB(ldcSXMLContactos))

                    cm.Parameters.AddWithValue("@Visitado", DAL.DALConn.NullValueDB(umUtilizador.Visitado))
                    cm.Parameters.AddWithValue("@DataVisita", DAL.DALConn.NullValueDB(umUtilizador.DataVisita))
                    cm.Parameters.AddWithValue("@ComercialVisita", DAL.DALConn.NullValueDB(umUtilizador.ComercialVisita))

                    cm.Parameters.AddWithValue("@PagamentoDespesasAlfandegarias", DAL.DALConn.NullValueDB(umUtilizador.PagamentoDespesasAlfandegarias))
                    cm.Parameters.AddWithValue("@PagamentoDespesasAlfandegariasConta", DAL.DALConn.NullValueDB(umUtilizador.PagamentoDespesasAlfandegariasConta))

                    Dim ldcSXMLOpcoes = ""
                    If Not umUtilizador.Opcoes Is Nothing AndAlso umUtilizador.Opcoes.Count > 0 Then
                        ldcSXMLOpcoes = "<OPCOES><OPCAO>" &
                                                String.Join("</OPCAO><OPCAO>", umUtilizador.Opcoes.Select(Function(x) $"<OP>{x.Opcao}</OP><VALOR>{x.Valor.ToString.Replace(",", ".")}</VALOR>").ToArray) &
                                            "</OPCAO></OPCOES>"
                    End If
                    cm.Parameters.AddWithValue("@Opcoes", DAL.DALConn.NullValueDB(ldcSXMLOpcoes))
                    ' Operador comes from the method argument rather than from umUtilizador, so
                    ' the value stored for it does not depend on the record being saved.
                    cm.Parameters.AddWithValue("@Operador", DAL.DALConn.NullValueDB(Operador))


                    cm.Parameters.AddWithValue("@GravacaoAutomaticaMoradas", DAL.DALConn.NullValueDB(umUtilizador.GravacaoAutomaticaMoradas))
                    cm.Parameters.AddWithValue("@CodigoClienteEnvialia", DAL.DALConn.NullValueDB(umUtilizador.CodigoClienteEnvialia))
                    cm.Parameters.AddWithValue("@CodigoClienteTipsa", DAL.DALConn.NullValueDB(umUtilizador.CodigoClienteTipsa))
                    cm.Parameters.AddWithValue("@AgendamentoEntrega", DAL.DALConn.NullValueDB(umUtilizador.AgendamentoEntrega))
                    cm.Parameters.AddWithValue("@RecolhaFema", DAL.DALConn.NullValueDB(umUtilizador.RecolhaFema))
                    cm.Parameters.AddWithValue("@GoExpressConta", DAL.DALConn.NullValueDB(umUtilizador.GoExpressConta))
                    cm.Parameters.AddWithValue("@RedurConta", DAL.DALConn.NullValueDB(umUtilizador.RedurConta))
                    cm.Parameters.AddWithValue("@CTTExpressoConta", DAL.DALConn.NullValueDB(umUtilizador.CTTExpressoConta))
                    cm.Parameters.AddWithValue("@ModeloEntradaCaixas", DAL.DALConn.NullValueDB(umUtilizador.ModeloEntradaCaixas))
                    cm.Parameters.AddWithValue("@CTTExpressoCentro", DAL.DALConn.NullValueDB(umUtilizador.CTTExpressoCentro))
                    cm.Parameters.AddWithValue("@FaturacaoConsolidada", DAL.DALConn.NullValueDB(umUtilizador.FaturacaoConsolidada))
                    cm.Parameters.AddWithValue("@RotaRecolha", DAL.DALConn.NullValueDB(umUtilizador.RotaRecolha))
                    cm.Parameters.AddWithValue("@RotaEntrega", DAL.DALConn.NullValueDB(umUtilizador.RotaEntrega))
                    cm.Parameters.AddWithValue("@DataEntrega", DAL.DALConn.NullValueDB(umUtilizador.DataEntrega))
                    cm.Parameters.AddWithValue("@AgendamentoRecolha", DAL.DALConn.NullValueDB(umUtilizador.AgendamentoRecolha))
                    cm.Parameters.AddWithValue("@DiasRecolha", TextFormatHelper.SerializeObject(umUtilizador.DiasRecolha))
                    cm.Parameters.AddWithValue("@EnvioDACsEmails", DAL.DALConn.NullValueDB(umUtilizador.EnvioDACsEmails))
                    cm.Parameters.AddWithValue("@ConverterInterno", DAL.DALConn.NullValueDB(umUtilizador.ConverterInterno))
                    cm.Parameters.AddWithValue("@ConverterNacional", DAL.DALConn.NullValueDB(umUtilizador.ConverterNacional))
                    cm.Parameters.AddWithValue("@ConverterEspanha", DAL.DALConn.NullValueDB(umUtilizador.ConverterEspanha))
                    cm.Parameters.AddWithValue("@BloquearAlteracaoServico", DAL.DALConn.NullValueDB(umUtilizador.BloquearAlteracaoServico))
                    cm.Parameters.AddWithValue("@HoraLimiteRecolha", DAL.DALConn.NullValueDB(umUtilizador.HoraLimiteRecolha))
                    cm.Parameters.AddWithValue("@PagamentoAto", DAL.DALConn.NullValueDB(umUtilizador.PagamentoAto))
                    cm.Parameters.AddWithValue("@DeFerias", DAL.DALConn.NullValueDB(umUtilizador.DeFerias))


                    cm.Parameters.AddWithValue("@LogisticaModeloEmailValidacaoPackingList", DAL.DALConn.NullValueDB(umUtilizador.LogisticaModeloEmailValidacaoPackingList))
                    cm.Parameters.AddWithValue("@LogisticaModeloExportacaoStock", DAL.DALConn.NullValueDB(umUtilizador.LogisticaModeloExportacaoStock))
                    cm.Parameters.AddWithValue("@LogisticaModeloCriacaoPedidoExpedicao", DAL.DALConn.NullValueDB(umUtilizador.LogisticaModeloCriacaoPedidoExpedicao))
                    cm.Parameters.AddWithValue("@LogisticaMetodoCriacaoPedidoExpedicao", DAL.DALConn.NullValueDB(umUtilizador.LogisticaMetodoCriacaoPedidoExpedicao))

                    cm.Parameters.AddWithValue("@LogisticaCriarPedidoExpedicaoCarregaMoradasEntradaCaixas", DAL.DALConn.NullValueDB(umUtilizador.LogisticaCriarPedidoExpedicaoCarregaMoradasEntradaCaixas))
                    cm.Parameters.AddWithValue("@LogisticaCriarPedidoExpedicaoSemExpedicao", DAL.DALConn.NullValueDB(umUtilizador.LogisticaCriarPedidoExpedicaoSemExpedicao))
                    cm.Parameters.AddWithValue("@LogisticaCriarPedidoExpedicaoCodigoNomeCliente", DAL.DALConn.NullValueDB(umUtilizador.LogisticaCriarPedidoExpedicaoCodigoNomeCliente))
                    cm.Parameters.AddWithValue("@LogisticaCriarPedidoExpedicaoEncomendaCodigoCliente", DAL.DALConn.NullValueDB(umUtilizador.LogisticaCriarPedidoExpedicaoEncomendaCodigoCliente))
                    cm.Parameters.AddWithValue("@LogisticaCriarPedidoExpedicaoEncomendaComCOD", DAL.DALConn.NullValueDB(umUtilizador.LogisticaCriarPedidoExpedicaoEncomendaComCOD))

                    cm.Parameters.AddWithValue("@EmailsNotificacaoCOD", DAL.DALConn.NullValueDB(umUtilizador.EmailsNotificacaoCOD))

                    cm.Parameters.AddWithValue("@Cotacao", DAL.DALConn.NullValueDB(umUtilizador.Cotacao))

                    ' Permissions are joined differently from the other lists: each item is
                    ' wrapped in its own Permissao tags and the pieces are joined with no
                    ' separator, which gives the same shape. For example, two items whose ToString
                    ' forms are 3 and 7 give
                    ' <Permissoes><Permissao>3</Permissao><Permissao>7</Permissao></Permissoes>.
                    Dim ldcSXMLPermissoes = ""
                    If Not umUtilizador.Permissoes Is Nothing AndAlso umUtilizador.Permissoes.Count > 0 Then
                        ldcSXMLPermissoes = "<Permissoes>" &
                                                String.Join("", umUtilizador.Permissoes.Select(Function(x) "<Permissao>" & x.Permissao.ToString & "</Permissao>").ToArray) &
                                            "</Permissoes>"
                    End If
                    cm.Parameters.AddWithValue("@Permissoes", DAL.DALConn.NullValueDB(ldcSXMLPermissoes))

                    cm.ExecuteNonQuery()
                End Using
                tr.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Returns every account, from the cache while it is still considered current. A reload fills
    ''' a new list and only then puts it in the cache, so a list that callers already hold never
    ''' changes, and calls that reload at the same time each return a whole list.
    ''' </summary>
    Public Function Lista() As List(Of clsUtilizadores)
        ' The first call starts from an empty list, so its count of 0 differs from any non-zero
        ' total and forces the first load.
        If ListaUtilizadores Is Nothing Then
            ListaUtilizadores = New List(Of clsUtilizadores)
        End If
        Dim TotalUsers As Integer
        Using conn As SqlConnection = New SqlConnection(DAL.DALConn.StringCnn)
            conn.Open()
            Using cm As New SqlClient.SqlCommand("getTotalUtilizadores", conn)
                ' The command type is left at Text, so the command text is the bare procedure
                ' name, which SQL Server runs as a procedure call. The scalar result is converted
                ' to Integer implicitly on assignment.
                TotalUsers = cm.ExecuteScalar
            End Using
            ' The cache is reloaded when its size differs from the database count or when it is
            ' more than 60 minutes old. For example, after a load at 10:00 with 120 rows, a call
            ' at 10:40 with 120 rows in the database returns the cache. A call at 10:40 with 121
            ' rows, or one at 11:05 with 120, reloads.
            If ListaUtilizadores.Count <> TotalUsers OrElse DataUpdate.AddMinutes(60) < Now Then
                ' The cache is replaced only after the fill. If Fill throws, the cache and DataUpdate
                ' keep their old values, and the next call tries again.
                Dim novaLista As New List(Of clsUtilizadores)
                Using table As DataTable = New DataTable()
                    ' ver_Utilizadores also runs as bare command text, on the connection already
                    ' opened for the count, which Fill leaves open.
                    Using cmd As SqlDataAdapter = New SqlDataAdapter("ver_Utilizadores", conn)
                        cmd.Fill(table)
                    End Using
                    ' The connection is closed once the rows are in memory and before the per-row
                    ' mapping, so mapping time does not hold the connection.
                    conn.Close()
                    If Not table Is Nothing Then
                        ' DataUpdate is stamped before the rows are mapped. If carregar_Ficha
                        ' throws on a row, the stamp has already moved forward while the old list
                        ' stays cached. A reload then happens again only when the counts differ or
                        ' another hour passes.
                        DataUpdate = Now
                        For Each dr As DataRow In table.Rows
                            novaLista.Add(carregar_Ficha(dr))
                        Next
                        ListaUtilizadores = novaLista
                    End If
                End Using
            End If
        End Using
        ' Callers receive the cached list itself, not a copy, so they must not add to it or remove
        ' from it; any change would be seen by every other caller until the next reload.
        Return ListaUtilizadores
    End Function

    ''' <summary>
    ''' Lists accounts for a role and an optional branch through getUtilizadoresSimplesCargo, and
    ''' maps the rows to clsSimples with DALConn.getLista. Filial passes through NullValueDB, so a
    ''' missing branch reaches the procedure in its null form, while Cargo is sent exactly as given.
    ''' </summary>
    Public Function ListaSimplesCargo(Cargo As String, Filial As String) As List(Of clsSimples)
        Using table As New DataTable
            Using conn As New SqlClient.SqlConnection(DALConn.StringCnn)
                conn.Open()
                Using cmd As New SqlClient.SqlDataAdapter("getUtilizadoresSimplesCargo", conn)
                    cmd.SelectCommand.CommandType = CommandType.StoredProcedure
                    cmd.SelectCommand.Parameters.AddWithValue("@Cargo", Cargo)
                    cmd.SelectCommand.Parameters.AddWithValue("@Filial", DALConn.NullValueDB(Filial))
                    cmd.Fill(table)
                    conn.Close()
                End Using
            End Using
            Return DALConn.getLista(Of clsSimples)(table, "")
        End Using
    End Function

    ''' <summary>
    ''' Runs the same procedure with the same parameters as ListaSimplesCargo, but maps the rows to
    ''' clsUtilizadores instead of clsSimples. If the procedure's parameters change, both methods
    ''' have to change together.
    ''' </summary>
    Public Function ListaSimplesCargo2(Cargo As String, Filial As String) As List(Of clsUtilizadores)
        Using table As New DataTable
            Using conn As New SqlClient.SqlConnection(DALConn.StringCnn)
                conn.Open()
                Using cmd As New SqlClient.SqlDataAdapter("getUtilizadoresSimplesCargo", conn)
                    cmd.SelectCommand.CommandType = CommandType.StoredProcedure
                    cmd.SelectCommand.Parameters.AddWithValue("@Cargo", Cargo)
                    cmd.SelectCommand.Parameters.AddWithValue("@Filial", DALConn.NullValueDB(Filial))
                    cmd.Fill(table)
                    conn.Close()
                End Using
            End Using
            Return DALConn.getLista(Of clsUtilizadores)(table, "")
        End Using
    End Function


    ''' <summary>
    ''' Returns the per-service volume figures for one company from
    ''' getUtilizadoresVolumetriaEmpresa, mapped to clsVolumetriaServico. The Return sits inside the
    ''' table's Using block, so getLista finishes building the list before the DataTable is
    ''' disposed.
    ''' </summary>
    Public Function ListaVolumetria(Empresa As String) As List(Of clsVolumetriaServico)
        Using table As New DataTable
            Using conn As New SqlClient.SqlConnection(DALConn.StringCnn)
                conn.Open()
                Using cmd As New SqlClient.SqlDataAdapter("getUtilizadoresVolumetriaEmpresa", conn)
                    cmd.SelectCommand.CommandType = CommandType.StoredProcedure
                    cmd.SelectCommand.Parameters.AddWithValue("@Empresa", Empresa)
                    cmd.Fill(table)
                    conn.Close()
                End Using
            End Using
            Return DALConn.getLista(Of clsVolumetriaServico)(table, "")
        End Using
    End Function

    ''' <summary>
    ''' Loads one account through ver_Utilizador, which returns several result sets: the account
    ''' row, then its third-party accounts, then its collection days. The account row goes through
    ''' carregar_Ficha, the same mapping Lista uses, so any column added there must also be returned
    ''' by this procedure.
    ''' </summary>
    Public Function Ficha(ByVal Username As String) As clsUtilizadores
        Dim myUser As clsUtilizadores = Nothing
        Using conn As SqlConnection = New SqlConnection(DAL.DALConn.StringCnn)
            conn.Open()
            Using ds As DataSet = New DataSet()
                Using cmd As SqlDataAdapter = New SqlDataAdapter("ver_Utilizador", conn)
                    cmd.SelectCommand.CommandType = CommandType.StoredProcedure
                    cmd.SelectCommand.Parameters.AddWithValue("Username", Username)
                    cmd.Fill(ds)
                End Using
                conn.Close()
                ' The method needs at least two result sets and a row in the first; otherwise
                ' myUser stays Nothing and Nothing is returned. Only the first row of the first
                ' table is mapped.
                If Not ds Is Nothing AndAlso ds.Tables.Count > 1 AndAlso ds.Tables(0).Rows.Count > 0 Then
                    myUser = carregar_Ficha(ds.Tables(0).Rows(0))
                    ' ContasTerceiros is replaced only when the second set has rows; otherwise it
                    ' keeps whatever a new clsUtilizadores holds. DBNull columns become empty
                    ' strings.
                    If ds.Tables(1).Rows.Count > 0 Then
                        myUser.ContasTerceiros = New List(Of clsContaTerceiros)
                        For Each dr As DataRow In ds.Tables(1).Rows
                            Dim myConta As New clsContaTerceiros
                            myConta.Conta = If(dr("Conta") Is DBNull.Value, "", dr("Conta"))
                            myConta.CodigoPostal = If(dr("CodigoPostal") Is DBNull.Value, "", dr("CodigoPostal"))
                            myConta.Pais = If(dr("Pais") Is DBNull.Value, "", dr("Pais"))

                            myUser.ContasTerceiros.Add(myConta)
                        Next
                    End If


                    ' The collection days come from the third result set and are mapped by
                    ' getLista, the same collection that Inserir and Alterar serialize into
                    ' @DiasRecolha.
                    myUser.DiasRecolha = DALConn.getLista(Of UtilizadorDiaRecolha)(ds.Tables(2), "")
                End If
            End Using
        End Using
        Return myUser
    End Function

    ''' <summary>
    ''' Changes a password through Alterar_utilizador_password, passing the user name, the new
    ''' password and the old one. The return value is the affected-row count from ExecuteNonQuery as
    ''' the procedure reports it. When the procedure turns NOCOUNT on, ADO.NET reports -1 instead.
    ''' </summary>
    Public Function Alterar_Password(ByVal Utilizador As String, ByVal Password_Antiga As String, ByVal Password_Nova As String) As Integer
        Using cmd = DALConn.defaultDB.GetStoredProcCommand("Alterar_utilizador_password")
            DALConn.defaultDB.AddInParameter(cmd, "Username", DbType.String, Utilizador)
            DALConn.defaultDB.AddInParameter(cmd, "password", DbType.String, Password_Nova)
            DALConn.defaultDB.AddInParameter(cmd, "oldpassword", DbType.String, Password_Antiga)

            Return DALConn.defaultDB.ExecuteNonQuery(cmd)
        End Using
    End Function

    ''' <summary>
    ''' Sets a new password through Reset_utilizador_password without taking the old one. It returns
    ''' the affected-row count from ExecuteNonQuery, with the same -1 case as Alterar_Password.
    ''' </summary>
    Public Function Reset_Password(ByVal Utilizador As String, ByVal Password_Nova As String) As Integer
        Using cmd = DALConn.defaultDB.GetStoredProcCommand("Reset_utilizador_password")
            DALConn.defaultDB.AddInParameter(cmd, "Username", DbType.String, Utilizador)
            DALConn.defaultDB.AddInParameter(cmd, "password", DbType.String, Password_Nova)

            Return DALConn.defaultDB.ExecuteNonQuery(cmd)
        End Using
    End Function

    ''' <summary>
    ''' Signs in through Login2 with the user name, password, application and version, and returns
    ''' Nothing when the first result set has no row. A found row is mapped by hand rather than
    ''' through carregar_Ficha, with DBNull text turned into an empty string. The second set fills
    ''' the third-party accounts, including the country name, and the third fills Cargos.
    ''' LoginMassivo repeats this mapping for a different procedure, so the two must be kept in
    ''' step.
    ''' </summary>
    Public Function Login(ByVal Utilizador As String, ByVal Password As String, ByVal Aplicacao As String, ByVal Versao As String) As clsUtilizadores
        Dim myUser As clsUtilizadores = Nothing
        Using ds As New DataSet
            Using conn As SqlConnection = New SqlConnection(DALConn.StringCnn)
                conn.Open()
                Using da As New SqlDataAdapter("Login2", conn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@UserName", Utilizador)
                    da.SelectCommand.Parameters.AddWithValue("@Password", Password)
                    da.SelectCommand.Parameters.AddWithValue("@Aplicacao", Aplicacao)
                    da.SelectCommand.Parameters.AddWithValue("@Versao", Versao)
                    da.Fill(ds)
                End Using
            End Using
            If Not ds Is Nothing Then
                If ds.Tables(0).Rows.Count > 0 Then
                    myUser = New clsUtilizadores
                    ' The column is tested as username and read as UserName. DataRow lookups fall
                    ' back to a case-insensitive match, so both names reach the same column; the
                    ' same applies to cargo and Cargo.
                    myUser.Username = IIf(ds.Tables(0).Rows(0)("username") Is DBNull.Value, "", ds.Tables(0).Rows(0)("UserName"))
                    myUser.Nome = IIf(ds.Tables(0).Rows(0)("Nome") Is DBNull.Value, "", ds.Tables(0).Rows(0)("Nome"))
                    myUser.Cargo = IIf(ds.Tables(0).Rows(0)("cargo") Is DBNull.Value, "", ds.Tables(0).Rows(0)("Cargo"))
                    myUser.Email = IIf(ds.Tables(0).Rows(0)("Email") Is DBNull.Value, "", ds.Tables(0).Rows(0)("Email"))
                    myUser.Contacto = IIf(ds.Tables(0).Rows(0)("Contacto") Is DBNull.Value, "", ds.Tables(0).Rows(0)("Contacto"))
                    myUser.Telefone = IIf(ds.Tables(0).Rows(0)("Telefone") Is DBNull.Value, "", ds.Tables(0).Rows(0)("Telefone"))
                    myUser.Morada = IIf(ds.Tables(0).Rows(0)("Morada") Is DBNull.Value, "", ds.Tables(0).Rows(0)("Morada"))
                    myUser.Codigo_Postal = IIf(ds.Tables(0).Rows(0)("Codigo_Postal") Is DBNull.Value, "", ds.Tables(0).Rows(0)("Codigo_Postal"))
                    myUser.Localidade = IIf(ds.Tables(0).Rows(0)("Localidade") Is DBNull.Value, "", ds.Tables(0).Rows(0)("Localidade"))
                    myUser.Pais = IIf(ds.Tables(0).Rows(0)("Pais") Is DBNull.Value, "", ds.Tables(0).Rows(0)("Pais"))
                    myUser.ContaTerceiros = If(ds.Tables(0).Rows(0)("ContaTerceiros") Is DBNull.Value, "", ds.Tables(0).Rows(0)("ContaTerceiros"))
                    myUser.PagamentoPortes = If(ds.Tables(0).Rows(0)("PagamentoPortes") Is DBNull.Value, 1, ds.Tables(0).Rows(0)("PagamentoPortes"))
                    myUser.PagamentoDespesasAlfandegarias = If(ds.Tables(0).Rows(0)("PagamentoDespesasAlfandegarias") Is DBNull.Value, 2, ds.Tables(0).Rows(0)("PagamentoDespesasAlfandegarias"))
                    myUser.PagamentoDespesasAlfandegariasConta = If(ds.Tables(0).Rows(0)("PagamentoDespesasAlfandegariasConta") Is DBNull.Value, "", ds.Tables(0).Rows(0)("PagamentoDespesasAlfandegariasConta"))
                    myUser.Filial = If(ds.Tables(0).Rows(0)("Filial") Is DBNull.Value, "", ds.Tables(0).Rows(0)("Filial"))
                    myUser.AgendamentoEntrega = If(ds.Tables(0).Rows(0)("AgendamentoEntrega") Is DBNull.Value, False, ds.Tables(0).Rows(0)("AgendamentoEntrega"))
                    myUser.CTTExpressoCentro = If(ds.Tables(0).Rows(0)("CTTExpressoCentro") Is DBNull.Value, "", ds.Tables(0).Rows(0)("CTTExpressoCentro"))
                    myUser.RotaRecolha = If(ds.Tables(0).Rows(0)("RotaRecolha") Is DBNull.Value, Nothing, ds.Tables(0).Rows(0)("RotaRecolha"))
                    myUser.RotaEntrega = If(ds.Tables(0).Rows(0)("RotaEntrega") Is DBNull.Value, Nothing, ds.Tables(0).Rows(0)("RotaEntrega"))
                    myUser.DataEntrega = If(ds.Tables(0).Rows(0)("DataEntrega") Is DBNull.Value, Nothing, ds.Tables(0).Rows(0)("DataEntrega"))

                    myUser.HoraLimiteRecolha = If(ds.Tables(0).Rows(0)("HoraLimiteRecolha") Is DBNull.Value, Nothing, ds.Tables(0).Rows(0)("HoraLimiteRecolha"))

                    myUser.RecolhaFema = If(ds.Tables(0).Rows(0)("RecolhaFema") Is DBNull.Value, False, ds.Tables(0).Rows(0)("RecolhaFema"))
                    myUser.AgendamentoRecolha = If(ds.Tables(0).Rows(0)("AgendamentoRecolha") Is DBNull.Value, False, ds.Tables(0).Rows(0)("AgendamentoRecolha"))
                    myUser.PagamentoAto = If(ds.Tables(0).Rows(0)("PagamentoAto") Is DBNull.Value, False, ds.Tables(0).Rows(0)("PagamentoAto"))
                    myUser.FilialExterna = If(ds.Tables(0).Rows(0)("FilialExterna") Is DBNull.Value, False, ds.Tables(0).Rows(0)("FilialExterna"))
                    myUser.AtualizarDados = If(ds.Tables(0).Rows(0)("AtualizarDados") Is DBNull.Value, False, ds.Tables(0).Rows(0)("AtualizarDados"))
                    ' From here on, six flags are read without a DBNull test, so the procedure has
                    ' to return a value for each one. AgendamentoEntrega is assigned a second
                    ' time, and this raw read replaces the defaulted value set above.
                    myUser.Particular = ds.Tables(0).Rows(0)("Particular")
                    myUser.NotificacaoEmail = ds.Tables(0).Rows(0)("NotificacaoEmail")
                    myUser.NotificacaoSMS = ds.Tables(0).Rows(0)("NotificacaoSMS")
                    myUser.NotificacaoTelefone = ds.Tables(0).Rows(0)("NotificacaoTelefone")
                    myUser.AgendamentoEntrega = ds.Tables(0).Rows(0)("AgendamentoEntrega")
                    myUser.DeFerias = ds.Tables(0).Rows(0)("DeFerias")
                    myUser.Cotacao = If(ds.Tables(0).Rows(0)("Cotacao") Is DBNull.Value, False, ds.Tables(0).Rows(0)("Cotacao"))
                    myUser.EtiquetaImpressao = If(ds.Tables(0).Rows(0)("EtiquetaImpressao") Is DBNull.Value, False, ds.Tables(0).Rows(0)("EtiquetaImpressao"))

                    If ds.Tables(1).Rows.Count > 0 Then
                        myUser.ContasTerceiros = New List(Of clsContaTerceiros)
                        For Each dr As DataRow In ds.Tables(1).Rows
                            Dim myConta As New clsContaTerceiros
                            myConta.Conta = If(dr("Conta") Is DBNull.Value, "", dr("Conta"))
                            myConta.CodigoPostal = If(dr("CodigoPostal") Is DBNull.Value, "", dr("CodigoPostal"))
                            myConta.Pais = If(dr("Pais") Is DBNull.Value, "", dr("Pais"))
                            ' Unlike in Ficha, the third-party rows here also carry the country
                            ' name, in a column called Nome, which is copied into PaisNome.
                            myConta.PaisNome = If(dr("Nome") Is DBNull.Value, "", dr("Nome"))

                            myUser.ContasTerceiros.Add(myConta)
                        Next
                    End If

                    ' Each row of the third set adds its Cargo value as a string, so Cargos holds
                    ' every role while Cargo above holds the single one from the account row. A
                    ' DBNull in that column makes the character-array cast throw.
                    myUser.Cargos = ds.Tables(2).Rows.Cast(Of Object)().Select(Function(x) New String(CType(x("Cargo"), Char()))).ToList
                End If
            End If
        End Using
        Return myUser
    End Function

    ''' <summary>
    ''' Sends the same request as Login to the LoginMassivo procedure and maps the reply the same
    ''' way. The procedure must return the same three result sets in the same order: account row,
    ''' third-party accounts, then roles.
    ''' </summary>
    Public Function LoginMassivo(ByVal Utilizador As String, ByVal Password As String, ByVal Aplicacao As String, ByVal Versao As String) As clsUtilizadores
        Dim myUser As clsUtilizadores = Nothing
        Using ds As New DataSet
            Using conn As SqlConnection = New SqlConnection(DALConn.StringCnn)
                conn.Open()
                Using da As New SqlDataAdapter("LoginMassivo", conn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@UserName", Utilizador)
                    da.SelectCommand.Parameters.AddWithValue("@Password", Password)
                    da.SelectCommand.Parameters.AddWithValue("@Aplicacao", Aplicacao)
                    da.SelectCommand.Parameters.AddWithValue("@Versao", Versao)
                    da.Fill(ds)
                End Using
            End Using
            If Not ds Is Nothing Then
                If ds.Tables(0).Rows.Count > 0 Then
                    myUser = New clsUtilizadores
                    myUser.Username = IIf(ds.Tables(0).Rows(0)("username") Is DBNull.Value, "", ds.Tables(0).Rows(0)("UserName"))
                    myUser.Nome = IIf(ds.Tables(0).Rows(0)("Nome") Is DBNull.Value, "", ds.Tables(0).Rows(0)("Nome"))
                    myUser.Cargo = IIf(ds.Tables(0).Rows(0)("cargo") Is DBNull.Value, "", ds.Tables(0).Rows(0)("Cargo"))
                    myUser.Email = IIf(ds.Tables(0).Rows(0)("Email") Is DBNull.Value, "", ds.Tables(0).Rows(0)("Email"))
                    myUser.Contacto = IIf(ds.Tables(0).Rows(0)("Contacto") Is DBNull.Value, "", ds.Tables(0).Rows(0)("Contacto"))
                    myUser.Telefone = IIf(ds.Tables(0).Rows(0)("Telefone") Is DBNull.Value, "", ds.Tables(0).Rows(0)("Telefone"))
                    myUser.Morada = IIf(ds.Tables(0).Rows(0)("Morada") Is DBNull.Value, "", ds.Tables(0).Rows(0)("Morada"))
                    myUser.Codigo_Postal = IIf(ds.Tables(0).Rows(0)("Codigo_Postal") Is DBNull.Value, "", ds.Tables(0).Rows(0)("Codigo_Postal"))
                    myUser.Localidade = IIf(ds.Tables(0).Rows(0)("Localidade") Is DBNull.Value, "", ds.Tables(0).Rows(0)("Localidade"))
                    myUser.Pais = IIf(ds.Tables(0).Rows(0)("Pais") Is DBNull.Value, "", ds.Tables(0).Rows(0)("Pais"))
                    myUser.ContaTerceiros = If(ds.Tables(0).Rows(0)("ContaTerceiros") Is DBNull.Value, "", ds.Tables(0).Rows(0)("ContaTerceiros"))
                    myUser.PagamentoPortes = If(ds.Tables(0).Rows(0)("PagamentoPortes") Is DBNull.Value, 1, ds.Tables(0).Rows(0)("PagamentoPortes"))
                    myUser.PagamentoDespesasAlfandegarias = If(ds.Tables(0).Rows(0)("PagamentoDespesasAlfandegarias") Is DBNull.Value, 2, ds.Tables(0).Rows(0)("PagamentoDespesasAlfandegarias"))
                    myUser.PagamentoDespesasAlfandegariasConta = If(ds.Tables(0).Rows(0)("PagamentoDespesasAlfandegariasConta") Is DBNull.Value, "", ds.Tables(0).Rows(0)("PagamentoDespesasAlfandegariasConta"))
                    myUser.Filial = If(ds.Tables(0).Rows(0)("Filial") Is DBNull.Value, "", ds.Tables(0).Rows(0)("Filial"))
                    myUser.AgendamentoEntrega = If(ds.Tables(0).Rows(0)("AgendamentoEntrega") Is DBNull.Value, False, ds.Tables(0).Rows(0)("AgendamentoEntrega"))
                    myUser.CTTExpressoCentro = If(ds.Tables(0).Rows(0)("CTTExpressoCentro") Is DBNull.Value, "", ds.Tables(0).Rows(0)("CTTExpressoCentro"))
                    myUser.RotaRecolha = If(ds.Tables(0).Rows(0)("RotaRecolha") Is DBNull.Value, Nothing, ds.Tables(0).Rows(0)("RotaRecolha"))
                    myUser.RotaEntrega = If(ds.Tables(0).Rows(0)("RotaEntrega") Is DBNull.Value, Nothing, ds.Tables(0).Rows(0)("RotaEntrega"))
                    myUser.DataEntrega = If(ds.Tables(0).Rows(0)("DataEntrega") Is DBNull.Value, Nothing, ds.Tables(0).Rows(0)("DataEntrega"))

                    myUser.HoraLimiteRecolha = If(ds.Tables(0).Rows(0)("HoraLimiteRecolha") Is DBNull.Value, Nothing, ds.Tables(0).Rows(0)("HoraLimiteRecolha"))

                    myUser.RecolhaFema = If(ds.Tables(0).Rows(0)("RecolhaFema") Is DBNull.Value, False, ds.Tables(0).Rows(0)("RecolhaFema"))
                    myUser.AgendamentoRecolha = If(ds.Tables(0).Rows(0)("AgendamentoRecolha") Is DBNull.Value, False, ds.Tables(0).Rows(0)("AgendamentoRecolha"))
                    myUser.PagamentoAto = If(ds.Tables(0).Rows(0)("PagamentoAto") Is DBNull.Value, False, ds.Tables(0).Rows(0)("PagamentoAto"))
                    myUser.FilialExterna = If(ds.Tables(0).Rows(0)("FilialExterna") Is DBNull.Value, False, ds.Tables(0).Rows(0)("FilialExterna"))
                    myUser.AtualizarDados = If(ds.Tables(0).Rows(0)("AtualizarDados") Is DBNull.Value, False, ds.Tables(0).Rows(0)("AtualizarDados"))
                    ' The same six flags as in Login are read here without a DBNull test.
                    myUser.Particular = ds.Tables(0).Rows(0)("Particular")
                    myUser.NotificacaoEmail = ds.Tables(0).Rows(0)("NotificacaoEmail")
                    myUser.NotificacaoSMS = ds.Tables(0).Rows(0)("NotificacaoSMS")
                    myUser.NotificacaoTelefone = ds.Tables(0).Rows(0)("NotificacaoTelefone")
                    myUser.AgendamentoEntrega = ds.Tables(0).Rows(0)("AgendamentoEntrega")
                    myUser.DeFerias = ds.Tables(0).Rows(0)("DeFerias")
                    myUser.Cotacao = If(ds.Tables(0).Rows(0)("Cotacao") Is DBNull.Value, False, ds.Tables(0).Rows(0)("Cotacao"))
                    myUser.EtiquetaImpressao = If(ds.Tables(0).Rows(0)("EtiquetaImpressao") Is DBNull.Value, False, ds.Tables(0).Rows(0)("EtiquetaImpressao"))

                    If ds.Tables(1).Rows.Count > 0 Then
                        myUser.ContasTerceiros = New List(Of clsContaTerceiros)
                        For Each dr As DataRow In ds.Tables(1).Rows
                            Dim myConta As New clsContaTerceiros
                            myConta.Conta = If(dr("Conta") Is DBNull.Value, "", dr("Conta"))
                            myConta.CodigoPostal = If(dr("CodigoPostal") Is DBNull.Value, "", dr("CodigoPostal"))
                            myConta.Pais = If(dr("Pais") Is DBNull.Value, "", dr("Pais"))
                            myConta.PaisNome = If(dr("Nome") Is DBNull.Value, "", dr("Nome"))

                            myUser.ContasTerceiros.Add(myConta)
                        Next
                    End If

                    myUser.Cargos = ds.Tables(2).Rows.Cast(Of Object)().Select(Function(x) New String(CType(x("Cargo"), Char()))).ToList
                End If
            End If
        End Using
        Return myUser
    End Function

    ''' <summary>
    ''' Looks up an account's display name by running ver_Utilizador through defaultDB and reading
    ''' only the Nome column of the first row. Codigo is copied from the argument rather than from
    ''' the data. Nothing is returned when no row is read, and any further result sets are left
    ''' unread.
    ''' </summary>
    Public Function Pesquisa_Nome(ByVal Username As String) As clsSimples
        Dim tmpUser As clsSimples = Nothing

        Using cmd = DALConn.defaultDB.GetStoredProcCommand("ver_Utilizador")
            DALConn.defaultDB.AddInParameter(cmd, "Username", DbType.String, Username)

            Using dr As IDataReader = DALConn.defaultDB.ExecuteReader(cmd)
                If Not dr Is Nothing AndAlso dr.Read Then
                    tmpUser = New clsSimples
                    tmpUser.Codigo = Username
                    tmpUser.Nome = IIf(dr("Nome") Is DBNull.Value, Nothing, dr("Nome"))
                End If
            End Using
        End Using
        Return tmpUser
    End Function

    ''' <summary>
    ''' Does the same lookup keyed on a billing account, through ver_Utilizador_Faturacao. Codigo
    ''' holds the billing account that was asked for, and only Nome is read from the first row.
    ''' </summary>
    Public Function Pesquisa_Nome_Conta_Faturacao(ByVal Conta_Faturacao As String) As clsSimples
        Dim tmpUser As clsSimples = Nothing

        Using cmd = DALConn.defaultDB.GetStoredProcCommand("ver_Utilizador_Faturacao")
            DALConn.defaultDB.AddInParameter(cmd, "Conta_Faturacao", DbType.String, Conta_Faturacao)

            Using dr As IDataReader = DALConn.defaultDB.ExecuteReader(cmd)
                If Not dr Is Nothing AndAlso dr.Read Then
                    tmpUser = New clsSimples
                    tmpUser.Codigo = Conta_Faturacao
                    tmpUser.Nome = IIf(dr("Nome") Is DBNull.Value, Nothing, dr("Nome"))
                End If
            End Using
        End Using
        Return tmpUser
    End Function

    ''' <summary>
    ''' Loads the full account from ver_Utilizador_Completo, which must return eight result sets in
    ''' this order: account, services, Quantum View emails, third-party accounts, contacts, options,
    ''' collection days and permissions. These are the same collections that Inserir and Alterar
    ''' write back as XML or serialized text. When getFicha yields Nothing for the first table, the
    ''' other tables are not read and Nothing is returned.
    ''' </summary>
    Public Function FichaCompleta(Username As String) As clsUtilizadores
        Dim myFicha As clsUtilizadores = Nothing
        Dim ds As New DataSet
        Using conn As New SqlConnection(DALConn.StringCnn)
            conn.Open()
            Using cmd As New SqlDataAdapter("ver_Utilizador_Completo", conn)
                cmd.SelectCommand.CommandType = CommandType.StoredProcedure
                cmd.SelectCommand.Parameters.AddWithValue("@Username", Username)
                cmd.Fill(ds)
            End Using
        End Using

        If Not ds Is Nothing Then
            myFicha = DALConn.getFicha(Of clsUtilizadores)(ds.Tables(0), "")
            If Not myFicha Is Nothing Then
                ' Each table is matched to its collection by position alone, so adding or removing
                ' a result set in the procedure shifts every later one onto the wrong collection.
                myFicha.Servicos = DALConn.getLista(Of clsClienteServico)(ds.Tables(1), "")
                myFicha.EmailQuantumView = DALConn.getLista(Of clsEmailQuantumView)(ds.Tables(2), "")
                myFicha.ContasTerceiros = DALConn.getLista(Of clsContaTerceiros)(ds.Tables(3), "")

                myFicha.Contactos = DALConn.getLista(Of UtilizadorContacto)(ds.Tables(4), "")
                myFicha.Opcoes = DALConn.getLista(Of UtilizadorOpcao)(ds.Tables(5), "")
                myFicha.DiasRecolha = DALConn.getLista(Of UtilizadorDiaRecolha)(ds.Tables(6), "")
                myFicha.Permissoes = DALConn.getLista(Of PermissaoSistema)(ds.Tables(7), "")

            End If
        End If

        Return myFicha
    End Function

    ''' <summary>
    ''' Reads an account's terms and alerts from getUtilizadorTermosAlertas. The account fields and
    ''' the TermosEAlertas list are both mapped from the first result set, so each row of that table
    ''' becomes one entry in the list.
    ''' </summary>
    Public Function FichaTermosEAlertas(Username As String) As clsUtilizadores
        Dim myFicha As clsUtilizadores = Nothing
        Dim ds As New DataSet
        Using conn As New SqlConnection(DALConn.StringCnn)
            conn.Open()
            Using cmd As New SqlDataAdapter("getUtilizadorTermosAlertas", conn)
                cmd.SelectCommand.CommandType = CommandType.StoredProcedure
                cmd.SelectCommand.Parameters.AddWithValue("@Codigo", Username)
                cmd.Fill(ds)
            End Using
        End Using

        If Not ds Is Nothing Then
            myFicha = DALConn.getFicha(Of clsUtilizadores)(ds.Tables(0), "")
            If Not myFicha Is Nothing Then
                myFicha.TermosEAlertas = DALConn.getLista(Of UtilizadorTermoEAlerta)(ds.Tables(0), "")
            End If
        End If

        Return myFicha
    End Function

    ''' <summary>
    ''' Completes a client registration request. It generates a random password, stores only the
    ''' output of Seguranca.Hash with the SHA setting, and updates the request through
    ''' Alterar_Registo_Cliente with the client code and branch. The plain password is returned to
    ''' the caller. If the procedure fails, the exception propagates and no password is returned.
    ''' </summary>
    Public Function RegistarPedidoCliente(ByVal IDRegisto As String, ByVal codigo As String, ByVal Filial As String) As String
        Dim Password As String = ""
        Using conn = New SqlConnection(DAL.DALConn.StringCnn)
            conn.Open()
            Using cmd = New SqlCommand("Alterar_Registo_Cliente", conn)
                Password = RandomPassword.Generate()
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@ID", IDRegisto)
                cmd.Parameters.AddWithValue("@Codigo_Primavera", codigo)
                cmd.Parameters.AddWithValue("@Password", Seguranca.Hash(Password, "SHA"))
                cmd.Parameters.AddWithValue("@Filial", Filial)
                cmd.ExecuteNonQuery()
            End Using
        End Using

        Return Password
    End Function

    ''' <summary>
    ''' Returns the first column of every row from getUsernameByFilial for one branch, in row order.
    ''' An empty result gives an empty list.
    ''' </summary>
    Public Function ListaClientesFilia(Filial As String) As List(Of String)
        Dim Lista As New List(Of String)

        Using tabela = New DataTable()
            Using conn = New SqlConnection(DAL.DALConn.StringCnn)
                conn.Open()
                Using da = New SqlDataAdapter("getUsernameByFilial", conn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Filial", Filial)
                    da.Fill(tabela)
                End Using
            End Using
            If Not tabela Is Nothing Then
                For Each dr As DataRow In tabela.Rows
                    ' dr(0) is converted to String implicitly when it is added, and a DBNull value
                    ' there makes that conversion throw.
                    Lista.Add(dr(0))
                Next
            End If
        End Using

        Return Lista
    End Function

    ''' <summary>
    ''' Returns the raw table from Ver_CP_Historico_Cliente for a client and a date range. The table
    ''' is not disposed here, so the caller owns it.
    ''' </summary>
    Public Function getHistoricoCartasPorte(Cliente As String, DataInicial As Date, DataFinal As Date) As DataTable
        Dim myTable As New DataTable

        Using conn As New SqlClient.SqlConnection(DALConn.StringCnn)
            conn.Open()
            Using cmd As New SqlClient.SqlDataAdapter("Ver_CP_Historico_Cliente", conn)
                cmd.SelectCommand.CommandType = CommandType.StoredProcedure
                cmd.SelectCommand.Parameters.AddWithValue("@Inicio", DataInicial)
                cmd.SelectCommand.Parameters.AddWithValue("@Fim", DataFinal)
                cmd.SelectCommand.Parameters.AddWithValue("@Cliente", Cliente)
                cmd.Fill(myTable)
            End Using
        End Using

        Return myTable
    End Function

    ''' <summary>
    ''' Runs the same query with the same three parameters as getHistoricoCartasPorte, but maps the
    ''' rows to CartaPorteHistorico through getLista.
    ''' </summary>
    Public Function getHistoricoCartasPorte2(Cliente As String, DataInicial As Date, DataFinal As Date) As List(Of CartaPorteHistorico)
        Dim myTable As New DataTable

        Using conn As New SqlClient.SqlConnection(DALConn.StringCnn)
            conn.Open()
            Using cmd As New SqlClient.SqlDataAdapter("Ver_CP_Historico_Cliente", conn)
                cmd.SelectCommand.CommandType = CommandType.StoredProcedure
                cmd.SelectCommand.Parameters.AddWithValue("@Inicio", DataInicial)
                cmd.SelectCommand.Parameters.AddWithValue("@Fim", DataFinal)
                cmd.SelectCommand.Parameters.AddWithValue("@Cliente", Cliente)
                cmd.Fill(myTable)
            End Using
        End Using

        Return DALConn.getLista(Of CartaPorteHistorico)(myTable, "")
    End Function

    ''' <summary>
    ''' Returns the scalar from verSeAcessoNegadoCE, converted implicitly to Boolean: a non-zero
    ''' number gives True, zero gives False, and an empty result (Nothing) also gives False.
    ''' </summary>
    Public Function verSeAcessoNegadoCE(Utilizador As String) As Boolean
        Using conn = New SqlConnection(DAL.DALConn.StringCnn)
            conn.Open()
            Using cmd = New SqlCommand("verSeAcessoNegadoCE", conn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Username", Utilizador)
                Return cmd.ExecuteScalar
            End Using
        End Using

    End Function

    ''' <summary>
    ''' With no declared return type, the function returns Object: the scalar from
    ''' getDocumentoHistoricoTabelas as it comes, or Nothing when the procedure returns no rows.
    ''' </summary>
    Public Function getTabelaHistorico()
        Using conn = New SqlConnection(DAL.DALConn.StringCnn)
            conn.Open()
            Using cmd = New SqlCommand("getDocumentoHistoricoTabelas", conn)
                cmd.CommandType = CommandType.StoredProcedure
                Return cmd.ExecuteScalar
            End Using
        End Using

    End Function

    ''' <summary>
    ''' Also returns Object: the first column of the first row from
    ''' ValidarTermosAlertasAtivosClienteAceites for the client, left for the caller to interpret.
    ''' </summary>
    Public Function ValidarTermosAlertasAtivosClienteAceites(ByVal Cliente As String)
        Using conn = New SqlConnection(DAL.DALConn.StringCnn)
            conn.Open()
            Using cmd = New SqlCommand("ValidarTermosAlertasAtivosClienteAceites", conn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Cliente", Cliente)
                Return cmd.ExecuteScalar
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Returns the client's active terms, mapped by getFicha from the table that
    ''' getClienteTermosCondicoesAtivos fills. What comes back for an empty table depends on
    ''' getFicha.
    ''' </summary>
    Public Function getTermosAtivos(Cliente As String) As Termo
        Dim myTermo As Termo = Nothing

        Using myTable As New DataTable
            Using conn As New SqlConnection(DAL.DALConn.StringCnn)
                conn.Open()
                Using cmd As New SqlDataAdapter("getClienteTermosCondicoesAtivos", conn)
                    cmd.SelectCommand.CommandType = CommandType.StoredProcedure
                    cmd.SelectCommand.Parameters.AddWithValue("@Cliente", Cliente)
                    cmd.Fill(myTable)
                End Using
            End Using

            If Not myTable Is Nothing Then
                myTermo = DALConn.getFicha(Of Termo)(myTable, "")
            End If
        End Using

        Return myTermo
    End Function

    ''' <summary>
    ''' Records the client's acceptance of the current terms through
    ''' RegistarTermosCondicoesClienteAtuais. Nothing is returned, so a failure shows up only as an
    ''' exception.
    ''' </summary>
    Public Sub AceitarTermos(Cliente As String)
        Using conn As New SqlConnection(DAL.DALConn.StringCnn)
            conn.Open()
            Using cmd As New SqlCommand("RegistarTermosCondicoesClienteAtuais", conn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Cliente", Cliente)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The parameters have no declared types, so each one is Object and AddWithValue infers the SQL
    ''' type from the runtime value. For example, a Date argument goes as a date and a String as
    ''' text.
    ''' </summary>
    Public Sub InserirLog(Cliente, Emails, Servicos, Operador, IDDocumento)
        Using conn = New SqlConnection(DAL.DALConn.StringCnn)
            conn.Open()
            Using cmd = New SqlCommand("InserirLogTabelas", conn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Cliente", Cliente)
                cmd.Parameters.AddWithValue("@Emails", Emails)
                cmd.Parameters.AddWithValue("@Servicos", Servicos)
                cmd.Parameters.AddWithValue("@Operador", Operador)
                cmd.Parameters.AddWithValue("@ID_Documento", IDDocumento)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Writes one entry through InserirHistoricoTabelasEmail with the ID, document, operator,
    ''' client, emails and services. As in InserirLog, each SQL type comes from the value passed.
    ''' </summary>
    Public Sub InserirHistoricoTabelasEmail(ID, Documento, Operador, Cliente, Emails, Servicos)
        Using conn = New SqlConnection(DAL.DALConn.StringCnn)
            conn.Open()
            Using cmd = New SqlCommand("InserirHistoricoTabelasEmail", conn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@ID", ID)
                cmd.Parameters.AddWithValue("@Documento", Documento)
                cmd.Parameters.AddWithValue("@Operador", Operador)
                cmd.Parameters.AddWithValue("@Cliente", Cliente)
                cmd.Parameters.AddWithValue("@Emails", Emails)
                cmd.Parameters.AddWithValue("@Servicos", Servicos)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub


    ''' <summary>
    ''' Saves part of an account through AtualizarFichaCliente: name, contact, address, email, the
    ''' private-client flag, notification options and label printing. Values are passed as they
    ''' stand, without the NullValueDB step used by Inserir and Alterar, and no transaction is
    ''' opened.
    ''' </summary>
    Public Sub ValidarFicha(Ficha As clsUtilizadores)
        Using conn = New SqlConnection(DAL.DALConn.StringCnn)
            conn.Open()

            Using cmd As New SqlClient.SqlCommand("AtualizarFichaCliente", conn)
                cmd.CommandType = CommandType.StoredProcedure

                cmd.Parameters.AddWithValue("@Username", Ficha.Username)
                cmd.Parameters.AddWithValue("@Nome", Ficha.Nome)
                cmd.Parameters.AddWithValue("@Contacto", Ficha.Contacto)
                cmd.Parameters.AddWithValue("@Telefone", Ficha.Telefone)
                cmd.Parameters.AddWithValue("@Morada", Ficha.Morada)
                cmd.Parameters.AddWithValue("@Pais", Ficha.Pais)
                cmd.Parameters.AddWithValue("@Codigo_Postal", Ficha.Codigo_Postal)
                cmd.Parameters.AddWithValue("@Localidade", Ficha.Localidade)
                cmd.Parameters.AddWithValue("@Email", Ficha.Email)
                cmd.Parameters.AddWithValue("@Particular", Ficha.Particular)
                cmd.Parameters.AddWithValue("@NotificacaoSMS", Ficha.NotificacaoSMS)
                cmd.Parameters.AddWithValue("@NotificacaoEmail", Ficha.NotificacaoEmail)
                cmd.Parameters.AddWithValue("@NotificacaoTelefone", Ficha.NotificacaoTelefone)
                cmd.Parameters.AddWithValue("@EtiquetaImpressao", Ficha.EtiquetaImpressao)


                cmd.ExecuteNonQuery()
            End Using

        End Using
    End Sub

    ''' <summary>
    ''' Returns the first column of each row from getFaturacaoConsolidadeUsers as a string, built
    ''' through the same character-array cast as in getCarregarAvisoExtendAreaUtilizador.
    ''' </summary>
    Public Function getFaturacaoConsolidadeUsers() As List(Of String)
        Dim ldcLista = New List(Of String)

        Using tabela = New DataTable()
            Using conn = New SqlConnection(DAL.DALConn.StringCnn)
                conn.Open()
                Using da = New SqlDataAdapter("getFaturacaoConsolidadeUsers", conn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.Fill(tabela)
                End Using
            End Using
            If Not tabela Is Nothing Then
                ldcLista = tabela.Rows.Cast(Of Object)().Select(Function(x) New String(CType(x(0), Char()))).ToList
            End If
        End Using
        Return ldcLista
    End Function

    ''' <summary>
    ''' Builds a client's price tables from getUtilizadorTabelas, whose three result sets are flat
    ''' price rows, extra-cost rows and extra volume-type rows. The flat rows are regrouped into one
    ''' tree per service: type, then zone, then package, then a list of weight and price pairs.
    ''' Extra costs and volume types are then attached to each service by service code, compared
    ''' without regard to case. getTabelasInativas repeats this grouping for a different procedure.
    ''' </summary>
    Public Function getTabelas(Codigo As String) As List(Of ClienteServicoPrecos)
        Dim ds As New DataSet

        Using conn As New SqlConnection(DALConn.StringCnn)
            conn.Open()
            Using cmd As New SqlDataAdapter("getUtilizadorTabelas", conn)
                cmd.SelectCommand.CommandType = CommandType.StoredProcedure
                cmd.SelectCommand.Parameters.AddWithValue("@Codigo", Codigo)
                cmd.Fill(ds)
            End Using
        End Using

        Dim ldcResult = New List(Of ClienteServicoPrecos)

        Dim ldcTabela = DALConn.getLista(Of ServicoZonaPacotePesos)(ds.Tables(0), "")
        Dim ldcCustos = DALConn.getLista(Of CustoAdicionalPreco)(ds.Tables(1), "")
        Dim ldcVolumes = DALConn.getLista(Of ServicoTipoVolumeExtra)(ds.Tables(2), "")

        ' Produces one ClienteServicoPrecos for each distinct service code found in the flat rows.
        For Each s In ldcTabela.Select(Function(x) x.Servico).Distinct.ToList
            Dim Tab = New ClienteServicoPrecos
            Tab.Tipos = New List(Of TipoZona)

            ' Every flat row of the service passes through this loop. Servico and ServicoNome are
            ' set on each pass, so ServicoNome ends up with the last row's value.
            For Each t In ldcTabela.Where(Function(x) x.Servico.ToLower = s.ToLower).ToList
                Tab.Servico = s
                Tab.ServicoNome = t.ServicoNome

                ' inserir tipo
                Dim lvtTipo = (From Tp In Tab.Tipos
                               Where Tp.Tipo = t.Tipo
                               Select Tp).FirstOrDefault
                ' A type node is added only the first time its Tipo value appears within this
                ' service. For example, rows (type 1, zone 2, package 3, weight 1) and (type 1,
                ' zone 2, package 3, weight 5) produce one type, one zone and one package holding
                ' two weight entries.
                If lvtTipo Is Nothing Then
                    lvtTipo = New TipoZona
                    lvtTipo.Tipo = t.Tipo
                    lvtTipo.Descricao = t.TipoNome
                    lvtTipo.Zonas = New List(Of ZonaPacotes)
                    Tab.Tipos.Add(lvtTipo)
                End If

                ' inserir zona
                Dim lvtZona = (From Z In lvtTipo.Zonas
                               Where Z.Zona = t.Zona
                               Select Z).FirstOrDefault
                ' Zones are looked up only inside the current type, so the same zone code under
                ' two different types becomes two separate nodes.
                If lvtZona Is Nothing Then
                    lvtZona = New ZonaPacotes
                    lvtZona.Zona = t.Zona
                    lvtZona.Nome = t.ZonaNome
                    lvtZona.ServicoZona = t.ServicoZona
                    lvtZona.Pacotes = New List(Of PacotePesos)
                    lvtTipo.Zonas.Add(lvtZona)
                End If

                ' inserir pacote
                Dim lvtPacote = (From P In lvtZona.Pacotes
                                 Where P.Pacote = t.Pacote
                                 Select P).FirstOrDefault
                ' Package settings such as PrecoAdicional and ValorMinimoVolume come from the row
                ' that first creates the package; later rows for that package only add weights.
                If lvtPacote Is Nothing Then
                    lvtPacote = New Classes.PacotePesos
                    lvtPacote.Pacote = t.Pacote
                    lvtPacote.Nome = t.PacoteNome
                    lvtPacote.ServicoPacote = t.ServicoPacote
                    lvtPacote.PrecoAdicional = t.PrecoAdicional
                    lvtPacote.ValorMinimoVolume = t.ValorMinimoVolume
                    lvtPacote.Pesos = New List(Of PesoPreco)
                    lvtZona.Pacotes.Add(lvtPacote)
                End If

                ' Each row adds exactly one weight and price pair, in the order the procedure
                ' returns the rows; nothing here sorts the pairs or checks for duplicates.
                lvtPacote.Pesos.Add(New PesoPreco With {.Peso = t.Peso, .Valor = t.Valor})
            Next

            ' ToLower on both sides makes the match ignore case. A null Servico in an extra-cost
            ' or volume row makes ToLower throw NullReferenceException.
            Tab.CustosAdicionais = ldcCustos.Where(Function(x) x.Servico.ToLower = s.ToLower).ToList
            Tab.TipoVolumesExtras = ldcVolumes.Where(Function(x) x.Servico.ToLower = s.ToLower).ToList

            ldcResult.Add(Tab)
        Next

        Return ldcResult
    End Function

    ''' <summary>
    ''' Reads the same three result sets from getUtilizadorTabelasInativas and groups them exactly
    ''' as getTabelas does. The two copies must be changed together to keep the returned shape the
    ''' same.
    ''' </summary>
    Public Function getTabelasInativas(Codigo As String) As List(Of ClienteServicoPrecos)
        Dim ds As New DataSet

        Using conn As New SqlConnection(DALConn.StringCnn)
            conn.Open()
            Using cmd As New SqlDataAdapter("getUtilizadorTabelasInativas", conn)
                cmd.SelectCommand.CommandType = CommandType.StoredProcedure
                cmd.SelectCommand.Parameters.AddWithValue("@Codigo", Codigo)
                cmd.Fill(ds)
            End Using
        End Using

        Dim ldcResult = New List(Of ClienteServicoPrecos)

        Dim ldcTabela = DALConn.getLista(Of ServicoZonaPacotePesos)(ds.Tables(0), "")
        Dim ldcCustos = DALConn.getLista(Of CustoAdicionalPreco)(ds.Tables(1), "")
        Dim ldcVolumes = DALConn.getLista(Of ServicoTipoVolumeExtra)(ds.Tables(2), "")

        For Each s In ldcTabela.Select(Function(x) x.Servico).Distinct.ToList
            Dim Tab = New ClienteServicoPrecos
            Tab.Tipos = New List(Of TipoZona)

            For Each t In ldcTabela.Where(Function(x) x.Servico.ToLower = s.ToLower).ToList
                Tab.Servico = s
                Tab.ServicoNome = t.ServicoNome

                ' inserir tipo
                Dim lvtTipo = (From Tp In Tab.Tipos
                               Where Tp.Tipo = t.Tipo
                               Select Tp).FirstOrDefault
                If lvtTipo Is Nothing Then
                    lvtTipo = New TipoZona
                    lvtTipo.Tipo = t.Tipo
                    lvtTipo.Descricao = t.TipoNome
                    lvtTipo.Zonas = New List(Of ZonaPacotes)
                    Tab.Tipos.Add(lvtTipo)
                End If

                ' inserir zona
                Dim lvtZona = (From Z In lvtTipo.Zonas
                               Where Z.Zona = t.Zona
                               Select Z).FirstOrDefault
                If lvtZona Is Nothing Then
                    lvtZona = New ZonaPacotes
                    lvtZona.Zona = t.Zona
                    lvtZona.Nome = t.ZonaNome
                    lvtZona.ServicoZona = t.ServicoZona
                    lvtZona.Pacotes = New List(Of PacotePesos)
                    lvtTipo.Zonas.Add(lvtZona)
                End If

                ' inserir pacote
                Dim lvtPacote = (From P In lvtZona.Pacotes
                                 Where P.Pacote = t.Pacote
                                 Select P).FirstOrDefault
                If lvtPacote Is Nothing Then
                    lvtPacote = New Classes.PacotePesos
                    lvtPacote.Pacote = t.Pacote
                    lvtPacote.Nome = t.PacoteNome
                    lvtPacote.ServicoPacote = t.ServicoPacote
                    lvtPacote.PrecoAdicional = t.PrecoAdicional
                    lvtPacote.ValorMinimoVolume = t.ValorMinimoVolume
                    lvtPacote.Pesos = New List(Of PesoPreco)
                    lvtZona.Pacotes.Add(lvtPacote)
                End If

                lvtPacote.Pesos.Add(New PesoPreco With {.Peso = t.Peso, .Valor = t.Valor})
            Next

            Tab.CustosAdicionais = ldcCustos.Where(Function(x) x.Servico.ToLower = s.ToLower).ToList
            Tab.TipoVolumesExtras = ldcVolumes.Where(Function(x) x.Servico.ToLower = s.ToLower).ToList

            ldcResult.Add(Tab)
        Next

        Return ldcResult
    End Function


    ''' <summary>
    ''' Returns the first row from getValorCustoAdicional for a client, a service and an extra cost,
    ''' with DBNull values turned into 0. Nothing is returned when no row comes back.
    ''' </summary>
    Public Function ValorCustoAdicional(ByVal Cliente As String, ByVal Servico As String, ByVal CustoAdicional As String) As clsCustosAdicionais
        Dim tmpCustosAdicionais As clsCustosAdicionais = Nothing
        Using cmdTable = New DataTable()
            Using conn = New SqlConnection(DAL.DALConn.StringCnn)
                conn.Open()
                Using da = New SqlDataAdapter("getValorCustoAdicional", conn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Cliente", Cliente)
                    da.SelectCommand.Parameters.AddWithValue("@Servico", Servico)
                    da.SelectCommand.Parameters.AddWithValue("@CustoAdicional", CustoAdicional)
                    da.Fill(cmdTable)
                End Using
                conn.Close()
            End Using
            If Not cmdTable Is Nothing AndAlso cmdTable.Rows.Count > 0 Then
                tmpCustosAdicionais = New clsCustosAdicionais
                tmpCustosAdicionais.CustoAdicional = IIf(cmdTable.Rows(0)("CustoAdicional") Is DBNull.Value, 0, cmdTable.Rows(0)("CustoAdicional"))
                tmpCustosAdicionais.ValorMaximo = IIf(cmdTable.Rows(0)("ValorMaximo") Is DBNull.Value, 0, cmdTable.Rows(0)("ValorMaximo"))
                ' The ValorMinimo column is stored in the property spelled ValorMinino.
                tmpCustosAdicionais.ValorMinino = IIf(cmdTable.Rows(0)("ValorMinimo") Is DBNull.Value, 0, cmdTable.Rows(0)("ValorMinimo"))
                tmpCustosAdicionais.ValorGeral = IIf(cmdTable.Rows(0)("ValorGeral") Is DBNull.Value, 0, cmdTable.Rows(0)("ValorGeral"))
                tmpCustosAdicionais.ValorKg = IIf(cmdTable.Rows(0)("ValorKg") Is DBNull.Value, 0, cmdTable.Rows(0)("ValorKg"))
            End If
        End Using
        Return tmpCustosAdicionais
    End Function

    ''' <summary>
    ''' Returns True only when VerificarTabelaPrecosCliente gives a numeric scalar equal to 1. For
    ''' example, 1 gives True, 0 or 2 give False, and an empty result (Nothing) or DBNull, which
    ''' IsNumeric rejects, gives False.
    ''' </summary>
    Public Function TemTabelaPrecos(Codigo As String, Servico As String) As Boolean
        Dim hr As Boolean = False
        Using conn As New SqlConnection(DALConn.StringCnn)
            conn.Open()
            Using cmd As New SqlCommand("VerificarTabelaPrecosCliente", conn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Cliente", Codigo)
                cmd.Parameters.AddWithValue("@Servico", Servico)
                Dim scalarResult As Object = cmd.ExecuteScalar()

                If scalarResult IsNot Nothing AndAlso IsNumeric(scalarResult) Then
                    hr = Convert.ToInt32(scalarResult) = 1
                    Return hr
                Else
                    Return False
                End If
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Removes one service's price table for a client through EliminarUtilizadorTabelas, passing
    ''' the operator along with the request.
    ''' </summary>
    Public Sub EliminarTabelas(Codigo As String, Servico As String, Operador As String)
        Using conn As New SqlConnection(DALConn.StringCnn)
            conn.Open()
            Using cmd As New SqlCommand("EliminarUtilizadorTabelas", conn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Cliente", Codigo)
                cmd.Parameters.AddWithValue("@Servico", Servico)
                cmd.Parameters.AddWithValue("@Operador", Operador)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Does the same as EliminarTabelas for all of the client's services at once, through
    ''' EliminarUtilizadorTabelasTodas.
    ''' </summary>
    Public Sub EliminarTabelasTodas(Codigo As String, Operador As String)
        Using conn As New SqlConnection(DALConn.StringCnn)
            conn.Open()
            Using cmd As New SqlCommand("EliminarUtilizadorTabelasTodas", conn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Cliente", Codigo)
                cmd.Parameters.AddWithValue("@Operador", Operador)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Works like getTermosAtivos for the active alert: the table from getClienteAlertaAtivo is
    ''' mapped by getFicha into an Alerta.
    ''' </summary>
    Public Function getAlertaAtivo(Cliente As String) As Alerta
        Dim myAlerta As Alerta = Nothing

        Using myTable As New DataTable
            Using conn As New SqlConnection(DAL.DALConn.StringCnn)
                conn.Open()
                Using cmd As New SqlDataAdapter("getClienteAlertaAtivo", conn)
                    cmd.SelectCommand.CommandType = CommandType.StoredProcedure
                    cmd.SelectCommand.Parameters.AddWithValue("@Cliente", Cliente)
                    cmd.Fill(myTable)
                End Using
            End Using

            If Not myTable Is Nothing Then
                myAlerta = DALConn.getFicha(Of Alerta)(myTable, "")
            End If
        End Using

        Return myAlerta
    End Function

    ''' <summary>
    ''' Records the client's acceptance of the current alert through RegistarAlertaAtualCliente, in
    ''' the same way that AceitarTermos handles terms.
    ''' </summary>
    Public Sub AceitarAlerta(Cliente As String)
        Using conn As New SqlConnection(DAL.DALConn.StringCnn)
            conn.Open()
            Using cmd As New SqlCommand("RegistarAlertaAtualCliente", conn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Cliente", Cliente)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Updates only the account's notes, together with the operator, through GravarUtilizadorNotas,
    ''' without the full save that Alterar performs.
    ''' </summary>
    Public Sub GravarNotas(Codigo As String, Notas As String, Operador As String)
        Using conn As New SqlConnection(DALConn.StringCnn)
            conn.Open()
            Using cmd As New SqlCommand("GravarUtilizadorNotas", conn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Cliente", Codigo)
                cmd.Parameters.AddWithValue("@Notas", Notas)
                cmd.Parameters.AddWithValue("@Operador", Operador)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Sets only the collection time limit, with the operator, through
    ''' AlterarUtilizadorHoraLimiteRecolha, sending the full DateTime value. Lista's cached record
    ''' keeps the old HoraLimiteRecolha until its next reload, because the account count does not
    ''' change.
    ''' </summary>
    Public Sub AlterarUtilizadorHoraLimiteRecolha(Utilizador As String, HoraLimiteRecolha As DateTime, Operador As String)
        Using cmdTable = New DataTable()
            Using conn = New SqlConnection(DAL.DALConn.StringCnn)
                conn.Open()
                Using cmd = New SqlCommand("AlterarUtilizadorHoraLimiteRecolha", conn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@Utilizador", Utilizador)
                    cmd.Parameters.AddWithValue("@HoraLimiteRecolha", HoraLimiteRecolha)
                    cmd.Parameters.AddWithValue("@Operador", Operador)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Searches clients by name through pesquisaClientesPorNome. Each row becomes a clsSimples with
    ''' Codigo taken from Username and Nome from Nome, both passed through DALConn.NullValue.
    ''' </summary>
    Public Function PesquisaClientesNome(nome As String) As List(Of Classes.clsSimples)
        Dim ldcResult = New List(Of Classes.clsSimples)

        Using tabela = New DataTable()
            Using conn = New SqlConnection(DAL.DALConn.StringCnn)
                conn.Open()
                Using da = New SqlDataAdapter("pesquisaClientesPorNome", conn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Nome", nome)
                    da.Fill(tabela)
                End Using
            End Using
            If Not tabela Is Nothing Then
                For Each dr As DataRow In tabela.Rows
                    ldcResult.Add(New Classes.clsSimples With {.Codigo = DALConn.NullValue(dr("Username")), .Nome = DALConn.NullValue(dr("Nome"))})
                Next
            End If
        End Using
        Return ldcResult
    End Function


    ''' <summary>
    ''' Lista de Clientes
    ''' </summary>
    ''' <returns>Lista de clientes Simples </returns>
    ''' <remarks>Listar os clientes simples para o utlizador Suporte comercial</remarks>
    Public Function listaClientesSimples() As List(Of Classes.clsSimples)
        Dim ldcResult = New List(Of Classes.clsSimples)

        Using tabela = New DataTable()
            Using conn = New SqlConnection(DAL.DALConn.StringCnn)
                conn.Open()
                Using da = New SqlDataAdapter("getListaClientesSimples", conn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.Fill(tabela)
                End Using
            End Using
            If Not tabela Is Nothing Then
                For Each dr As DataRow In tabela.Rows
                    ' Uses the same mapping as PesquisaClientesNome. Because DataRow falls back to
                    ' a case-insensitive match, UserName here finds a Username column too.
                    ldcResult.Add(New Classes.clsSimples With {.Codigo = DALConn.NullValue(dr("UserName")), .Nome = DALConn.NullValue(dr("Nome"))})
                Next
            End If
        End Using
        Return ldcResult
    End Function

    ''' <summary>
    ''' Pedido de Valor de Cotação 
    ''' </summary>
    ''' <param name="umPedido">Pedido de Cotacao</param>
    ''' <returns>Lista de CotacaoValor</returns>
    Public Function PedirCotacao(umPedido As PedidoCotacao) As List(Of CotacaoValor)
        Dim ldcResult As New List(Of CotacaoValor)
        Dim ldcCustosExtra As List(Of CotacaoValorCustoExtra) = Nothing
        Dim ldcVolumes As List(Of CotacaoValorVolumes) = Nothing

        Using ds As New DataSet
            Using conn As SqlConnection = New SqlConnection(DAL.DALConn.StringCnn)
                conn.Open()
                Using da As New SqlDataAdapter("PedirCotacao", conn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    ' The whole request is serialized by TextFormatHelper.SerializeObject into one
                    ' text parameter, so the procedure receives that helper's text form rather
                    ' than separate fields.
                    da.SelectCommand.Parameters.AddWithValue("@Pedido", TextFormatHelper.SerializeObject(umPedido))
                    da.Fill(ds)
                End Using
            End Using
            If Not ds Is Nothing Then
                ' Three result sets come back in a fixed order: quoted values per service, then
                ' extra costs, then volumes.
                ldcResult = DALConn.getLista(Of CotacaoValor)(ds.Tables(0), "")
                ldcCustosExtra = DALConn.getLista(Of CotacaoValorCustoExtra)(ds.Tables(1), "")
                ldcVolumes = DALConn.getLista(Of CotacaoValorVolumes)(ds.Tables(2), "")
            End If
            If Not ldcResult Is Nothing Then
                ' Extras and volumes are attached to each quoted service whose Servico matches
                ' exactly with =, and a service with no matching rows gets an empty list rather
                ' than Nothing. For example, extra rows for services A, A and B give the A entry
                ' two extras and the B entry one.
                If Not ldcCustosExtra Is Nothing Then ldcResult.ForEach(Sub(Servico)
                                                                            Servico.Extras = (From Ex In ldcCustosExtra
                                                                                              Where Ex.Servico = Servico.Servico
                                                                                              Select Ex).ToList
                                                                        End Sub)
                If Not ldcVolumes Is Nothing Then ldcResult.ForEach(Sub(Servico)
                                                                        Servico.Volumes = (From Vol In ldcVolumes
                                                                                           Where Vol.Servico = Servico.Servico
                                                                                           Select Vol).ToList
                                                                    End Sub)
            End If
        End Using

        Return ldcResult
    End Function

    Public Sub CopiarAgenda(Origem As String, Destino As String)
        Using conn As New SqlConnection(DAL.DALConn.StringCnn)
            conn.Open()
            Using cmd As New SqlCommand("Copiar_Agenda_Contactos", conn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Cliente_Origem", Origem)
                cmd.Parameters.AddWithValue("@Cliente_Destino", Destino)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Returns every row from getClienteTermosEAlertasAtivos for the client, mapped by getLista
    ''' before the DataTable is disposed.
    ''' </summary>
    Public Function getTermosEAlertaAtivos(Cliente As String) As List(Of TermoEAlerta)
        Using myTable As New DataTable
            Using conn As New SqlClient.SqlConnection(DALConn.StringCnn)
                conn.Open()
                Using cmd As New SqlClient.SqlDataAdapter("getClienteTermosEAlertasAtivos", conn)
                    cmd.SelectCommand.CommandType = CommandType.StoredProcedure
                    cmd.SelectCommand.Parameters.AddWithValue("@Cliente", Cliente)
                    cmd.Fill(myTable)
                End Using
            End Using

            Return DALConn.getLista(Of TermoEAlerta)(myTable, "")
        End Using

    End Function


    ''' <summary>
    ''' Records acceptance of a given version through RegistarAceitacaoTermoEAlerta. Confirmado is
    ''' sent as the text the caller supplies.
    ''' </summary>
    Public Sub AceitarTermoEAlerta(Cliente As String, Versao As String, Confirmado As String)
        Using conn As New SqlConnection(DALConn.StringCnn)
            conn.Open()
            Using cmd As New SqlCommand("RegistarAceitacaoTermoEAlerta", conn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Cliente", Cliente)
                cmd.Parameters.AddWithValue("@Versao", Versao)
                cmd.Parameters.AddWithValue("@Confirmado", Confirmado)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Stores a client's answer text through RegistarResposta; there is no return value, so a
    ''' failure shows up only as an exception.
    ''' </summary>
    Public Sub RegistoResposta(Cliente As String, Resposta As String)
        Using conn As New SqlConnection(DAL.DALConn.StringCnn)
            conn.Open()
            Using cmd As New SqlCommand("RegistarResposta", conn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Cliente", Cliente)
                cmd.Parameters.AddWithValue("@Resposta", Resposta)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Function GetSeClienteResposta(ByVal Cliente As String) As List(Of RespostaInquerito)
        Dim ldcResult As New List(Of RespostaInquerito)

        Using tabela = New DataTable()
            Using conn = New SqlConnection(DAL.DALConn.StringCnn)
                conn.Open()
                Using da = New SqlDataAdapter("GetSeClienteResposta", conn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Username", Cliente)
                    da.Fill(tabela)
                End Using
            End Using
            If Not tabela Is Nothing Then
                ldcResult = DALConn.getLista(Of RespostaInquerito)(tabela, "")
            End If
        End Using
        Return ldcResult
    End Function

#End Region

    ''' <summary>
    ''' Returns the raw table from getClienteRecolhasHistorico for a client and a date range; the
    ''' caller owns the table.
    ''' </summary>
    Public Function getHistoricoRecolhas(Cliente As String, DataInicial As Date, DataFinal As Date) As DataTable
        Dim myTable As New DataTable

        Using conn As New SqlClient.SqlConnection(DALConn.StringCnn)
            conn.Open()
            Using cmd As New SqlClient.SqlDataAdapter("getClienteRecolhasHistorico", conn)
                cmd.SelectCommand.CommandType = CommandType.StoredProcedure
                cmd.SelectCommand.Parameters.AddWithValue("@Inicio", DataInicial)
                cmd.SelectCommand.Parameters.AddWithValue("@Fim", DataFinal)
                cmd.SelectCommand.Parameters.AddWithValue("@Cliente", Cliente)
                cmd.Fill(myTable)
            End Using
        End Using

        Return myTable
    End Function


    ''' <summary>
    ''' Listar permissões de sistema
    ''' </summary>
    ''' <returns>List(Of PermissaoSistema)</returns>
    Public Function getPermissoesSistema() As List(Of PermissaoSistema)
        Using tabela = New DataTable()
            Using conn = New SqlConnection(DAL.DALConn.StringCnn)
                conn.Open()
                Using da = New SqlDataAdapter("getPermissoesSistema", conn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.Fill(tabela)
                End Using
            End Using
            ' Maps every row to PermissaoSistema, the same type held in an account's Permissoes
            ' and sent by Alterar.
            Return DALConn.getLista(Of PermissaoSistema)(tabela, "")
        End Using
    End Function

    ''' <summary>
    ''' Lists active couriers from ver_Estafetas_Ativos through defaultDB, filling only Username,
    ''' Nome, ContaSuspensa and Filial; every other property keeps its default.
    ''' </summary>
    Public Function ListaEstafetasAtivos() As List(Of clsUtilizadores)
        Dim Lista As New List(Of clsUtilizadores)
        Using dr As IDataReader = DALConn.defaultDB.ExecuteReader("ver_Estafetas_Ativos")
            If Not dr Is Nothing Then
                Dim tmpUser As New clsUtilizadores
                Do While dr.Read
                    tmpUser.Username = IIf(dr("Username") Is DBNull.Value, Nothing, dr("Username"))
                    tmpUser.Nome = IIf(dr("Nome") Is DBNull.Value, Nothing, dr("Nome"))
                    tmpUser.ContaSuspensa = IIf(dr("ContaSuspensa") Is DBNull.Value, Nothing, dr("ContaSuspensa"))
                    tmpUser.Filial = IIf(dr("Filial") Is DBNull.Value, Nothing, dr("Filial"))


                    Lista.Add(tmpUser)
                    ' A fresh object is created after each Add so that every list entry is a
                    ' separate instance; one unused object is left over when the loop ends.
                    tmpUser = New clsUtilizadores
                Loop
            End If
        End Using
        Return Lista
    End Function
End Class
