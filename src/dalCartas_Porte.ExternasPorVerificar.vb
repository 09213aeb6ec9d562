' Reads waybill data through two stored procedures and turns the returned rows into objects for
' callers. Ver_Carta_Porte_N_Ext loads one waybill header and its extras from two result sets into
' a single clsCarta_Porte_Cliente. Lista_Em_Falta_Verificar_2 loads a flat list of waybills for a
' company, branch and day, then groups it by customer. Each function opens its own connection,
' fills an in-memory DataSet and closes the connection before mapping. No state is shared between
' the two functions, so they can be called in any order.
Imports System.Data.SqlClient
Imports Transportes.Global.Common.TextFormat
Imports Microsoft.Practices.EnterpriseLibrary.Data

Partial Public Class dalCartas_Porte
    Inherits dalBase

    ''' <summary>
    ''' Returns Nothing unless the procedure answers with exactly two result sets and at least one
    ''' header row. Otherwise it returns one populated object built from the first header row.
    ''' </summary>
    Public Function Ver_Carta_Porte_N_Ext(ByVal Empresa As String, ByVal Cartas_Porte As String) As Classes.clsCarta_Porte_Cliente
        Dim InfoReg As Classes.clsCarta_Porte_Cliente = Nothing
        Dim IsFound As Boolean = False

        ' The DataSet lives outside the connection's Using block. All mapping below works on rows
        ' already copied into memory after the connection is disposed.
        Using ds_VerCartasPorte = New DataSet
            Using Conn = New SqlConnection(DALConn.StringCnn)
                Conn.Open()


                ' Both arguments go in as String through AddWithValue, so the provider sends them
                ' as string parameters whatever the procedure declares.
                Using da_VerCartasPorte = New SqlDataAdapter("Ver_Carta_Porte_N_Ext_UPS", Conn)

                    da_VerCartasPorte.SelectCommand.CommandType = CommandType.StoredProcedure
                    da_VerCartasPorte.SelectCommand.Parameters.AddWithValue("@Empresa", Empresa)
                    da_VerCartasPorte.SelectCommand.Parameters.AddWithValue("@Cartas_Porte", Cartas_Porte)
                    ' Fill adds one DataTable per result set the procedure returns, in the order
                    ' they come back. Tables(0) and Tables(1) below depend on that order.
                    da_VerCartasPorte.Fill(ds_VerCartasPorte)
                End Using

            End Using


            If Not ds_VerCartasPorte Is Nothing Then
                ' The header and its extras must arrive as exactly two result sets. One set, three
                ' sets or an empty first set all leave InfoReg as Nothing. When several header
                ' rows come back, only the first is read.
                If ds_VerCartasPorte.Tables.Count = 2 AndAlso ds_VerCartasPorte.Tables(0).Rows.Count > 0 Then

                    Dim myRow As DataRow = ds_VerCartasPorte.Tables(0).Rows(0)

                    InfoReg = New Classes.clsCarta_Porte_Cliente

                    With InfoReg
                        ' IIf evaluates both branches before choosing, so ToString runs even on
                        ' DBNull; DBNull.ToString gives an empty string, so this does not throw.
                        ' Each line below maps DBNull to Nothing or an empty Nullable. Any other
                        ' value is assigned as the raw Object, which relies on late-bound
                        ' conversion to the property's type.
                        .ID = IIf(myRow("ID") Is DBNull.Value, Nothing, myRow("ID").ToString)
                        .Carta_Porte = IIf(myRow("Carta_Porte") Is DBNull.Value, New Nullable(Of Integer)(), myRow("Carta_Porte"))
                        .Serie = IIf(myRow("Serie") Is DBNull.Value, Nothing, myRow("Serie"))
                        .Utilizador = IIf(myRow("Utilizador") Is DBNull.Value, Nothing, myRow("Utilizador"))
                        .Cliente = IIf(myRow("Cliente") Is DBNull.Value, Nothing, myRow("Cliente"))
                        .Servico = IIf(myRow("Servico") Is DBNull.Value, Nothing, myRow("Servico"))
                        .De = IIf(myRow("De") Is DBNull.Value, Nothing, myRow("De"))
                        .NomeRemetente = IIf(myRow("NomeRemetente") Is DBNull.Value, Nothing, myRow("NomeRemetente"))
                        .TelefoneRemetente = IIf(myRow("TelefoneRemetente") Is DBNull.Value, Nothing, myRow("TelefoneRemetente"))
                        .Morada1Remetente = IIf(myRow("Morada1Remetente") Is DBNull.Value, Nothing, myRow("Morada1Remetente"))
                        .Morada2Remetente = IIf(myRow("Morada2Remetente") Is DBNull.Value, Nothing, myRow("Morada2Remetente"))
                        .CodigoPostalRemetente = IIf(myRow("CodigoPostalRemetente") Is DBNull.Value, Nothing, myRow("CodigoPostalRemetente"))
                        .CidadeRemetente = IIf(myRow("CidadeRemetente") Is DBNull.Value, Nothing, myRow("CidadeRemetente"))
                        .PaisRemetente = IIf(myRow("PaisRemetente") Is DBNull.Value, Nothing, myRow("PaisRemetente"))
                        .USA_EstadoRemetente = IIf(myRow("USA_EstadoRemetente") Is DBNull.Value, Nothing, myRow("USA_EstadoRemetente"))
                        .Para = IIf(myRow("Para") Is DBNull.Value, Nothing, myRow("Para"))
                        .NomeDestinatario = IIf(myRow("NomeDestinatario") Is DBNull.Value, Nothing, myRow("NomeDestinatario"))
                        .TelefoneDestinatario = IIf(myRow("TelefoneDestinatario") Is DBNull.Value, Nothing, myRow("TelefoneDestinatario"))
                        .Morada1Destinatario = IIf(myRow("Morada1Destinatario") Is DBNull.Value, Nothing, myRow("Morada1Destinatario"))
                        .Morada2Destinatario = IIf(myRow("Morada2Destinatario") Is DBNull.Value, Nothing, myRow("Morada2Destinatario"))
                        .CodigoPostalDestinatario = IIf(myRow("CodigoPostalDestinatario") Is DBNull.Value, Nothing, myRow("CodigoPostalDestinatario"))
                        .CidadeDestinatario = IIf(myRow("CidadeDestinatario") Is DBNull.Value, Nothing, myRow("CidadeDestinatario"))
                        .PaisDestinatario = IIf(myRow("PaisDestinatario") Is DBNull.Value, Nothing, myRow("PaisDestinatario"))
                        .USA_EstadoDestinatario = IIf(myRow("USA_EstadoDestinatario") Is DBNull.Value, Nothing, myRow("USA_EstadoDestinatario"))
                        ' A Char property takes a Char or a one-character value from the column. A
                        ' longer string converts to its first character under Visual Basic's
                        ' conversion rules.
                        .Tipo_Destinatario = IIf(myRow("Tipo_Destinatario") Is DBNull.Value, New Nullable(Of Char)(), myRow("Tipo_Destinatario"))
                        .Contra_Reembolso = IIf(myRow("Contra_Reembolso") Is DBNull.Value, New Nullable(Of Boolean)(), myRow("Contra_Reembolso"))
                        .Valor = IIf(myRow("Valor") Is DBNull.Value, New Nullable(Of Decimal)(), myRow("Valor"))
                        .Contra_Reembolso_Valor = IIf(myRow("Contra_Reembolso_Valor") Is DBNull.Value, New Nullable(Of Decimal)(), myRow("Contra_Reembolso_Valor"))
                        .Contra_Reembolso_Percentagem = IIf(myRow("Contra_Reembolso_Percentagem") Is DBNull.Value, New Nullable(Of Decimal)(), myRow("Contra_Reembolso_Percentagem"))
                        .paga_observacoes = IIf(myRow("paga_observacoes") Is DBNull.Value, Nothing, myRow("paga_observacoes"))
                        .Empresa_Externa = IIf(myRow("Empresa_Externa") Is DBNull.Value, Nothing, myRow("Empresa_Externa"))
                        .Num_Carta_Porte_Ext = IIf(myRow("Num_Carta_Porte_Ext") Is DBNull.Value, Nothing, myRow("Num_Carta_Porte_Ext"))
                        .Servico_Ext = IIf(myRow("Servico_Ext") Is DBNull.Value, Nothing, myRow("Servico_Ext"))
                        .Total_Pacotes = IIf(myRow("Total_Pacotes") Is DBNull.Value, New Nullable(Of Short)(), myRow("Total_Pacotes"))
                        .Total_Kgs = IIf(myRow("Total_Kgs") Is DBNull.Value, New Nullable(Of Decimal)(), myRow("Total_Kgs"))
                        .Relacao = IIf(myRow("Relacao") Is DBNull.Value, New Nullable(Of Decimal)(), myRow("Relacao"))
                        .Taxa_Combustivel = IIf(myRow("Taxa_Combustivel") Is DBNull.Value, New Nullable(Of Decimal)(), myRow("Taxa_Combustivel"))
                        .Taxa_Combustivel_Desconto = IIf(myRow("Taxa_Combustivel_Desconto") Is DBNull.Value, New Nullable(Of Decimal)(), myRow("Taxa_Combustivel_Desconto"))
                        .Total = IIf(myRow("Total") Is DBNull.Value, New Nullable(Of Decimal)(), myRow("Total"))
                        .Data = IIf(myRow("Data") Is DBNull.Value, New Nullable(Of Date)(), myRow("Data"))
                        .Estado = IIf(myRow("Estado") Is DBNull.Value, Nothing, myRow("Estado"))
                        .Hora_Fecho = IIf(myRow("Hora_Fecho") Is DBNull.Value, New Nullable(Of Date)(), myRow("Hora_Fecho"))
                        .validacao = IIf(myRow("validacao") Is DBNull.Value, Nothing, myRow("validacao"))
                        .Tipo = IIf(myRow("Tipo") Is DBNull.Value, New Nullable(Of Char)(), myRow("Tipo"))
                        .Pri_NumDoc = IIf(myRow("Pri_NumDoc") Is DBNull.Value, New Nullable(Of Integer)(), myRow("Pri_NumDoc"))
                        .Pri_TipoDoc = IIf(myRow("Pri_TipoDoc") Is DBNull.Value, Nothing, myRow("Pri_TipoDoc"))
                        .Pri_Serie = IIf(myRow("Pri_Serie") Is DBNull.Value, Nothing, myRow("Pri_Serie"))
                        .Pri_Filial = IIf(myRow("Pri_Filial") Is DBNull.Value, Nothing, myRow("Pri_Filial"))
                        .Tipo_Pacote = IIf(myRow("Tipo_Pacote") Is DBNull.Value, Nothing, myRow("Tipo_Pacote"))
                        .Pedido_Documento = IIf(myRow("Pedido_Documento") Is DBNull.Value, New Nullable(Of Boolean)(), myRow("Pedido_Documento"))
                        .Pedido_Documento_Observacoes = IIf(myRow("Pedido_Documento_Observacoes") Is DBNull.Value, Nothing, myRow("Pedido_Documento_Observacoes"))
                        .Forma_Irregular = IIf(myRow("Forma_Irregular") Is DBNull.Value, New Nullable(Of Boolean)(), myRow("Forma_Irregular"))
                        .Valor_Forma_Irregular = IIf(myRow("Valor_Forma_Irregular") Is DBNull.Value, New Nullable(Of Decimal)(), myRow("Valor_Forma_Irregular"))
                        .Seguro = IIf(myRow("Seguro") Is DBNull.Value, New Nullable(Of Boolean)(), myRow("Seguro"))
                        .Valor_Mercadoria = IIf(myRow("Valor_Mercadoria") Is DBNull.Value, New Nullable(Of Decimal)(), myRow("Valor_Mercadoria"))
                        .Seguro_Valor = IIf(myRow("Seguro_Valor") Is DBNull.Value, New Nullable(Of Decimal)(), myRow("Seguro_Valor"))
                        .Seguro_Desconto = IIf(myRow("Seguro_Desconto") Is DBNull.Value, New Nullable(Of Decimal)(), myRow("Seguro_Desconto"))
                        .Recolha_Entrega = IIf(myRow("Recolha_Entrega") Is DBNull.Value, New Nullable(Of Boolean)(), myRow("Recolha_Entrega"))
                        .Recolha_Pacotes = IIf(myRow("Recolha_Pacotes") Is DBNull.Value, New Nullable(Of Short)(), myRow("Recolha_Pacotes"))
                        .Cliente_Nome = IIf(myRow("Cliente_Nome") Is DBNull.Value, Nothing, myRow("Cliente_Nome"))
                        ' The column names differ from the property names on these three lines.
                        ' Conta_Faturacao fills Cliente_Conta_Faturacao, and the two
                        ' Desconto_Seguro columns fill Cliente_Seguro_Nacional and
                        ' Cliente_Seguro_Internacional. Renaming either side means updating this
                        ' mapping.
                        .Cliente_Conta_Faturacao = IIf(myRow("Conta_Faturacao") Is DBNull.Value, Nothing, myRow("Conta_Faturacao"))
                        .Cliente_Seguro_Nacional = IIf(myRow("Desconto_Seguro_Nacional") Is DBNull.Value, Nothing, myRow("Desconto_Seguro_Nacional"))
                        .Cliente_Seguro_Internacional = IIf(myRow("Desconto_Seguro_Internacional") Is DBNull.Value, Nothing, myRow("Desconto_Seguro_Internacional"))
                        ' Unlike the other fields, the manual price fields fall back to 0 rather
                        ' than Nothing when the column is DBNull. Callers therefore see 0 for a
                        ' missing override.
                        .PrecoManual = IIf(myRow("PrecoManual") Is DBNull.Value, 0, myRow("PrecoManual"))
                        .PrecoManualFornecedor = IIf(myRow("PrecoManualFornecedor") Is DBNull.Value, 0, myRow("PrecoManualFornecedor"))
                        ' If short-circuits where IIf does not. Here both branches are cheap, so
                        ' the result is the same as on the neighbouring lines.
                        .PrecoManualTaxaCombustivel = If(myRow("PrecoManualTaxaCombustivel") Is DBNull.Value, 0, myRow("PrecoManualTaxaCombustivel"))
                        ' The second result set becomes the Extras list through DALConn.getLista,
                        ' typed as CartaPorteExtra, with an empty string as its second argument.
                        .Extras = DALConn.getLista(Of Classes.CartaPorteExtra)(ds_VerCartasPorte.Tables(1), "")
                    End With

                End If
            End If
        End Using

        ' Nothing here means no matching waybill, or a result shape other than the expected two
        ' sets.
        Return InfoReg
    End Function


    ''' <summary>
    ''' Returns one entry per distinct Cliente in the procedure's first result set, each holding
    ''' that customer's waybills. It returns an empty list when no rows come back.
    ''' </summary>
    Public Function Lista_Em_Falta_Verificar_2(Empresa As String, Filial As String, Dia As Date) As List(Of Classes.ClientesPorVerificar)

        Dim Lista As New List(Of Classes.ClientesPorVerificar)

        Using ds_Clientes = New DataSet

            Using Connect As New SqlConnection(DALConn.StringCnn)

                Connect.Open()

                ' The procedure receives company, branch and the day as a Date parameter. Its
                ' first result set must expose Cliente, CartaPorte, Data, TotalKgs and
                ' TotalPacotes columns.
                Using da_Clientes = New SqlDataAdapter("getCartasPortePorValidar", Connect)

                    da_Clientes.SelectCommand.CommandType = CommandType.StoredProcedure
                    da_Clientes.SelectCommand.Parameters.AddWithValue("@Empresa", Empresa)
                    da_Clientes.SelectCommand.Parameters.AddWithValue("@Filial", Filial)
                    da_Clientes.SelectCommand.Parameters.AddWithValue("@Dia", Dia)

                    ' Only Tables(0) is read below, so Fill must produce at least one result set
                    ' or the indexer throws.
                    da_Clientes.Fill(ds_Clientes)

                End Using

            End Using

            If ds_Clientes IsNot Nothing Then
                ' Distinct runs on the Cliente values before grouping, and each value is converted
                ' to String by the For Each. The column must therefore hold non-null values. For
                ' example, rows (A,10), (B,11), (A,12) give two customers, A and B.
                For Each Cliente As String In (From x In ds_Clientes.Tables(0).Rows Select x("Cliente")).Distinct.ToList

                    ' 1 - linha para cada cliente retornadoS
                    Dim infoClientes = New Classes.ClientesPorVerificar With {.Cliente = Cliente}

                    ' 2 - obter as cartas de porte para um cliente
                    infoClientes.CartasPorte = (From x In ds_Clientes.Tables(0).Rows Where x("Cliente") = Cliente Select New Classes.CartaPortePorVerificar With {.CartaPorte = x("CartaPorte"), .Data = x("Data"), .TotalKgs = x("TotalKgs"), .TotalPacotes = x("TotalPacotes")}).ToList

                    ' 3 - juntar todas as faturar (1 coluna) 
                    infoClientes.CartasPorte.ForEach(Sub(x)
                                                         Return
                                                     End Sub)

                    ' Every distinct customer is added once, with CartasPorte already filtered to
                    ' its own rows. In the example, A gets waybills 10 and 12 and B gets 11.
                    Lista.Add(infoClientes)

                Next
            End If
        End Using

        ' The list is built entirely from the in-memory DataSet. Nothing depends on the connection
        ' after this point.
        Return Lista

    End Function


End Class
