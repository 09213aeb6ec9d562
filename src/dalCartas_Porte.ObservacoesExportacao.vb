' Provides data-access methods on dalCartas_Porte, each of which opens its own SqlConnection from
' DALConn.StringCnn, runs one stored procedure and releases everything through Using blocks, so
' calls share no connection or state. One method writes remarks and billing flags for a single
' note identified by a GUID. The other two take lists of strings, which they join into a small XML
' document sent as one parameter. They turn the result rows either into a plain list of
' identifiers or into a BindingList of clients, each client holding a BindingList of
' clsSCartas_Porte built from a second result table.
Imports Transportes.Global.Common.TextFormat
Imports Classes
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data
Imports System.Data.SqlClient
Imports System.ComponentModel

Partial Public Class dalCartas_Porte
    Inherits dalBase


    ''' <summary>
    ''' Updates a note's remarks and billing flags through AlterarCartaPorteObservacoesXPTO.
    ''' CartaPorte must be a GUID string. Only ServicoFaturacao and EnvioUrgente pass through
    ''' NullValueDB, and a Nothing Observacoes is sent as NULL; the other values are sent as given.
    ''' </summary>
    Public Sub AlterarObservacoes(ByVal CartaPorte As String, ByVal Observacoes As String, ByVal ErroFaturacao As Boolean, ByVal AcompanhamentoManual As Boolean, ByVal ServicoFaturacao As String, ByVal EnvioUrgente As Boolean, ByVal Operador As String)
        Using cn As New SqlConnection(DALConn.StringCnn)
            cn.Open()
            Using cmd As New SqlCommand("AlterarCartaPorteObservacoesXPTO", cn)
                cmd.CommandType = CommandType.StoredProcedure
                ' New Guid throws for a string that is not in GUID form and for Nothing, so the
                ' procedure is never called in those cases; the connection opened above is still
                ' released by its Using block.
                cmd.Parameters.AddWithValue("@CartaPorte", New Guid(CartaPorte))
                ' CObj gives both operands of If the type Object, which the two-argument form
                ' needs to choose between a String and DBNull.Value.
                cmd.Parameters.AddWithValue("@Observacoes", If(CObj(Observacoes), DBNull.Value))
                cmd.Parameters.AddWithValue("@ErroFaturacao", ErroFaturacao)
                cmd.Parameters.AddWithValue("@AcompanhamentoManual", AcompanhamentoManual)
                cmd.Parameters.AddWithValue("@ServicoFaturacao", DALConn.NullValueDB(ServicoFaturacao))
                cmd.Parameters.AddWithValue("@EnvioUrgente", DALConn.NullValueDB(EnvioUrgente))
                cmd.Parameters.AddWithValue("@Operador", Operador)
                ' The affected-row count is discarded, so the caller learns nothing from this
                ' method about whether any row matched the GUID.
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Returns the CartaPorte values of the rows the procedure sends back for the given
    ''' identifiers, as strings and in row order.
    ''' </summary>
    Public Function verCartasPorteAnulasFaturacao(ByVal CartasPorte As List(Of String)) As List(Of String)
        Dim ListaCartasPorte As New List(Of String)
        Using Dt As New DataTable
            Using cn As New SqlConnection(DALConn.StringCnn)
                cn.Open()
                Using da As New SqlDataAdapter("verCartasPorteAnulasFaturacao", cn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    ' For {"A","B"} the parameter is
                    ' "<CARTASPORTE><CARTAPORTE>A</CARTAPORTE><CARTAPORTE>B</CARTAPORTE></CARTASPORTE>".
                    ' An empty list still produces one empty CARTAPORTE element. A list of Nothing
                    ' throws before the query runs.
                    da.SelectCommand.Parameters.AddWithValue("@CartasPorte", "<CARTASPORTE><CARTAPORTE>" & String.Join("</CARTAPORTE><CARTAPORTE>", CartasPorte.ToArray()) & "</CARTAPORTE></CARTASPORTE>")
                    da.Fill(Dt)
                End Using
                cn.Close()
            End Using

            If Not Dt Is Nothing Then
                ' Dt.Rows is a non-generic collection, so x is typed Object and Item is resolved
                ' at run time. Each CartaPorte value is converted to a character array and rebuilt
                ' as a String. The list is built before the DataTable is disposed, and no rows
                ' gives an empty list.
                ListaCartasPorte = (From x In Dt.Rows Select New String(CType(x.Item("CartaPorte"), Char()))).ToList
            End If
        End Using
        Return ListaCartasPorte
    End Function
    ''' <summary>
    ''' Loads the notes to export for a company, optionally restricted to a set of service codes. It
    ''' groups them by client: each row of the first result table becomes a ClienteCartasPorte,
    ''' whose CartasPorte holds the matching rows of the second table.
    ''' </summary>
    Public Function Ver_Cartas_Porte_Exportar(ByVal Empresa As String, ByVal Servicos As List(Of String)) As BindingList(Of ClienteCartasPorte)
        Dim Cln As New BindingList(Of ClienteCartasPorte)
        Using cn As New SqlConnection(DALConn.StringCnn)
            cn.Open()
            Using da As New SqlDataAdapter("ver_Cartas_Porte_Exportar", cn)
                Dim xMl As String = ""
                ' When Servicos is Nothing or empty, xMl stays "" and that empty string is what
                ' reaches NullValueDB. Otherwise, for {"X","Y"}, it becomes
                ' "<Servicos><Servico>X</Servico><Servico>Y</Servico></Servicos>".
                If Not Servicos Is Nothing AndAlso Servicos.Count > 0 Then
                    xMl = "<Servicos><Servico>" & String.Join("</Servico><Servico>", Servicos.ToArray()) & "</Servico></Servicos>"
                End If

                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.Parameters.AddWithValue("@Empresa", DALConn.NullValueDB(Empresa))
                da.SelectCommand.Parameters.AddWithValue("@Servico", DALConn.NullValueDB(xMl))
                Using Ds As New DataSet
                    da.Fill(Ds)
                    ' Rows are read only when the procedure returns exactly three tables. Any
                    ' other count leaves Cln empty without raising an error.
                    If Not Ds Is Nothing AndAlso Ds.Tables.Count = 3 Then
                        For Each R As DataRow In Ds.Tables(0).Rows
                            Dim Cliente As New ClienteCartasPorte
                            Cliente.CartasPorte = New BindingList(Of clsSCartas_Porte)
                            With Cliente
                                ' Null client columns become "", whereas null note columns below
                                ' mostly become Nothing. The PaisNome column feeds the Pais
                                ' property.
                                .Nome = If(R.Item("Nome") Is DBNull.Value, "", R.Item("Nome"))
                                .Username = If(R.Item("Username") Is DBNull.Value, "", R.Item("Username"))
                                .Morada = If(R.Item("Morada") Is DBNull.Value, "", R.Item("Morada"))
                                .Codigo_Postal = If(R.Item("Codigo_Postal") Is DBNull.Value, "", R.Item("Codigo_Postal"))
                                .Localidade = If(R.Item("Localidade") Is DBNull.Value, "", R.Item("Localidade"))
                                .Pais = If(R.Item("PaisNome") Is DBNull.Value, "", R.Item("PaisNome"))
                                .Telefone = If(R.Item("Telefone") Is DBNull.Value, "", R.Item("Telefone"))
                                .Email = If(R.Item("Email") Is DBNull.Value, "", R.Item("Email"))
                                .Contacto = If(R.Item("Contacto") Is DBNull.Value, "", R.Item("Contacto"))
                                .Filial = If(R.Item("Filial") Is DBNull.Value, "", R.Item("Filial"))
                                ' A note belongs to a client when its FacturarContador and the
                                ' client's id are equal as strings. The whole second table is
                                ' scanned once per client, so 50 clients and 1,000 notes cost
                                ' 50,000 comparisons. A client with no matching notes is still
                                ' added, with an empty CartasPorte.
                                For Each Rw As DataRow In (From x In Ds.Tables(1).Rows Where x.Item("FacturarContador").ToString = R.Item("id").ToString Select x).ToList
                                    Dim Carta As New clsSCartas_Porte
                                    With Carta
                                        ' IIf evaluates both branches before choosing. Here that
                                        ' is harmless, because reading a DBNull item and calling
                                        ' ToString on it yields "" without throwing. Selecionada
                                        ' and ID receive their values as text.
                                        .Selecionada = IIf(Rw.Item("EnviarExportacao") Is DBNull.Value, Nothing, Rw.Item("EnviarExportacao").ToString)
                                        .ID = IIf(Rw.Item("ID") Is DBNull.Value, Nothing, Rw.Item("ID").ToString)
                                        .Carta_Porte = IIf(Rw.Item("Carta_Porte") Is DBNull.Value, Nothing, Rw.Item("Carta_Porte"))
                                        .Serie = IIf(Rw.Item("Serie") Is DBNull.Value, Nothing, Rw.Item("Serie"))
                                        .Utilizador = IIf(Rw.Item("Utilizador") Is DBNull.Value, Nothing, Rw.Item("Utilizador"))
                                        .Cliente = IIf(Rw.Item("Cliente") Is DBNull.Value, Nothing, Rw.Item("Cliente"))
                                        .Servico = IIf(Rw.Item("Servico") Is DBNull.Value, Nothing, Rw.Item("Servico"))
                                        .De = IIf(Rw.Item("De") Is DBNull.Value, Nothing, Rw.Item("De"))
                                        .NomeRemetente = IIf(Rw.Item("NomeRemetente") Is DBNull.Value, Nothing, Rw.Item("NomeRemetente"))
                                        .TelefoneRemetente = IIf(Rw.Item("TelefoneRemetente") Is DBNull.Value, Nothing, Rw.Item("TelefoneRemetente"))
                                        .Morada1Remetente = IIf(Rw.Item("Morada1Remetente") Is DBNull.Value, Nothing, Rw.Item("Morada1Remetente"))
                                        .Morada2Remetente = IIf(Rw.Item("Morada2Remetente") Is DBNull.Value, Nothing, Rw.Item("Morada2Remetente"))
                                        .CodigoPostalRemetente = IIf(Rw.Item("CodigoPostalRemetente") Is DBNull.Value, Nothing, Rw.Item("CodigoPostalRemetente"))
                                        .CidadeRemetente = IIf(Rw.Item("CidadeRemetente") Is DBNull.Value, Nothing, Rw.Item("CidadeRemetente"))
                                        ' PaisNomeRemetente, PaisNomeDestinatario and later
                                        ' ServicoNome feed properties with different names, so
                                        ' renaming one of these columns in the procedure must be
                                        ' mirrored here.
                                        .PaisRemetente = IIf(Rw.Item("PaisNomeRemetente") Is DBNull.Value, Nothing, Rw.Item("PaisNomeRemetente"))
                                        .Para = IIf(Rw.Item("Para") Is DBNull.Value, Nothing, Rw.Item("Para"))
                                        .NomeDestinatario = IIf(Rw.Item("NomeDestinatario") Is DBNull.Value, Nothing, Rw.Item("NomeDestinatario"))
                                        .TelefoneDestinatario = IIf(Rw.Item("TelefoneDestinatario") Is DBNull.Value, Nothing, Rw.Item("TelefoneDestinatario"))
                                        .Morada1Destinatario = IIf(Rw.Item("Morada1Destinatario") Is DBNull.Value, Nothing, Rw.Item("Morada1Destinatario"))
                                        .Morada2Destinatario = IIf(Rw.Item("Morada2Destinatario") Is DBNull.Value, Nothing, Rw.Item("Morada2Destinatario"))
                                        .CodigoPostalDestinatario = IIf(Rw.Item("CodigoPostalDestinatario") Is DBNull.Value, Nothing, Rw.Item("CodigoPostalDestinatario"))
                                        .CidadeDestinatario = IIf(Rw.Item("CidadeDestinatario") Is DBNull.Value, Nothing, Rw.Item("CidadeDestinatario"))
                                        .PaisDestinatario = IIf(Rw.Item("PaisNomeDestinatario") Is DBNull.Value, Nothing, Rw.Item("PaisNomeDestinatario"))
                                        .Tipo_Destinatario = IIf(Rw.Item("Tipo_Destinatario") Is DBNull.Value, Nothing, Rw.Item("Tipo_Destinatario"))
                                        .Contra_Reembolso = IIf(Rw.Item("Contra_Reembolso") Is DBNull.Value, Nothing, Rw.Item("Contra_Reembolso"))
                                        .Valor = IIf(Rw.Item("Valor") Is DBNull.Value, Nothing, Rw.Item("Valor"))
                                        ' Unlike most columns, this percentage and the discounts,
                                        ' amounts and counts below default to 0 when null. The
                                        ' flags Forma_Irregular, Seguro and Recolha_Entrega
                                        ' default to False instead of Nothing.
                                        .Contra_Reembolso_Percentagem = IIf(Rw.Item("Contra_Reembolso_Percentagem") Is DBNull.Value, 0, Rw.Item("Contra_Reembolso_Percentagem"))
                                        .paga_observacoes = IIf(Rw.Item("paga_observacoes") Is DBNull.Value, Nothing, Rw.Item("paga_observacoes"))
                                        .Empresa_Externa = IIf(Rw.Item("Empresa_Externa") Is DBNull.Value, Nothing, Rw.Item("Empresa_Externa"))
                                        .Num_Carta_Porte_Ext = IIf(Rw.Item("Num_Carta_Porte_Ext") Is DBNull.Value, Nothing, Rw.Item("Num_Carta_Porte_Ext"))
                                        .Servico_Ext = IIf(Rw.Item("Servico_Ext") Is DBNull.Value, Nothing, Rw.Item("Servico_Ext"))
                                        .Total_Pacotes = IIf(Rw.Item("Total_Pacotes") Is DBNull.Value, Nothing, Rw.Item("Total_Pacotes"))
                                        .Total_Kgs = IIf(Rw.Item("Total_Kgs") Is DBNull.Value, Nothing, Rw.Item("Total_Kgs"))
                                        .Relacao = IIf(Rw.Item("Relacao") Is DBNull.Value, Nothing, Rw.Item("Relacao"))
                                        .Taxa_Combustivel = IIf(Rw.Item("Taxa_Combustivel") Is DBNull.Value, Nothing, Rw.Item("Taxa_Combustivel"))
                                        .Taxa_Combustivel_Desconto = IIf(Rw.Item("Taxa_Combustivel_Desconto") Is DBNull.Value, 0, Rw.Item("Taxa_Combustivel_Desconto"))
                                        .Total = IIf(Rw.Item("Total") Is DBNull.Value, Nothing, Rw.Item("Total"))
                                        .Data = IIf(Rw.Item("Data") Is DBNull.Value, Nothing, Rw.Item("Data"))
                                        .Estado = IIf(Rw.Item("Estado") Is DBNull.Value, Nothing, Rw.Item("Estado"))
                                        .Tipo = IIf(Rw.Item("Tipo") Is DBNull.Value, Nothing, Rw.Item("Tipo"))
                                        .validacao = IIf(Rw.Item("Validacao") Is DBNull.Value, Nothing, Rw.Item("Validacao"))
                                        .Pri_NumDoc = IIf(Rw.Item("Pri_NumDoc") Is DBNull.Value, Nothing, Rw.Item("Pri_NumDoc"))
                                        .Pri_TipoDoc = IIf(Rw.Item("Pri_TipoDoc") Is DBNull.Value, Nothing, Rw.Item("Pri_TipoDoc"))
                                        .Pri_Serie = IIf(Rw.Item("Pri_Serie") Is DBNull.Value, Nothing, Rw.Item("Pri_Serie"))
                                        .Pri_Filial = IIf(Rw.Item("Pri_Filial") Is DBNull.Value, Nothing, Rw.Item("Pri_Filial"))
                                        .Filial = IIf(Rw.Item("Filial") Is DBNull.Value, Nothing, Rw.Item("Filial"))
                                        .Tipo_Pacote = IIf(Rw.Item("Tipo_Pacote") Is DBNull.Value, Nothing, Rw.Item("Tipo_Pacote"))
                                        .Pedido_Documento = IIf(Rw.Item("Pedido_Documento") Is DBNull.Value, Nothing, Rw.Item("Pedido_Documento"))
                                        .Pedido_Documento_Observacoes = IIf(Rw.Item("Pedido_Documento_Observacoes") Is DBNull.Value, Nothing, Rw.Item("Pedido_Documento_Observacoes"))
                                        .Forma_Irregular = IIf(Rw.Item("Forma_Irregular") Is DBNull.Value, False, Rw.Item("Forma_Irregular"))
                                        .Valor_Forma_Irregular = IIf(Rw.Item("Valor_Forma_Irregular") Is DBNull.Value, 0, Rw.Item("Valor_Forma_Irregular"))
                                        .Seguro = IIf(Rw.Item("Seguro") Is DBNull.Value, False, Rw.Item("Seguro"))
                                        .Valor_Mercadoria = IIf(Rw.Item("Valor_Mercadoria") Is DBNull.Value, 0, Rw.Item("Valor_Mercadoria"))
                                        .Seguro_Valor = IIf(Rw.Item("Seguro_Valor") Is DBNull.Value, 0, Rw.Item("Seguro_Valor"))
                                        .Seguro_Desconto = IIf(Rw.Item("Seguro_Desconto") Is DBNull.Value, 0, Rw.Item("Seguro_Desconto"))
                                        .USA_EstadoRemetente = IIf(Rw.Item("USA_EstadoRemetente") Is DBNull.Value, Nothing, Rw.Item("USA_EstadoRemetente"))
                                        .USA_EstadoDestinatario = IIf(Rw.Item("USA_EstadoDestinatario") Is DBNull.Value, Nothing, Rw.Item("USA_EstadoDestinatario"))
                                        .Recolha_Entrega = IIf(Rw.Item("Recolha_Entrega") Is DBNull.Value, False, Rw.Item("Recolha_Entrega"))
                                        .Recolha_Pacotes = IIf(Rw.Item("Recolha_Pacotes") Is DBNull.Value, 0, Rw.Item("Recolha_Pacotes"))
                                        ' These last two use If, which evaluates only the branch
                                        ' it picks, unlike the IIf calls above.
                                        .CartaPorte = If(Rw.Item("CartaPorte") Is DBNull.Value, Nothing, Rw.Item("CartaPorte"))
                                        .NomeServico = If(Rw.Item("ServicoNome") Is DBNull.Value, Nothing, Rw.Item("ServicoNome"))
                                        ' Notes are appended in the order the second table returns
                                        ' them, so the order within each client follows the
                                        ' procedure's row order.
                                        Cliente.CartasPorte.Add(Carta)
                                    End With
                                Next

                                ' Clients are added in the order of the first table, including
                                ' those whose CartasPorte stayed empty.
                                Cln.Add(Cliente)
                            End With
                        Next
                    End If
                End Using
            End Using
        End Using

        ' The returned list is never Nothing. An empty list means either that the first table had
        ' no rows or that the procedure did not return exactly three tables.
        Return Cln
    End Function

End Class
