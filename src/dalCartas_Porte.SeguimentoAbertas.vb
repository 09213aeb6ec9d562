' Reads and updates open Cartas_Porte records through SQL Server stored procedures, and each call
' opens and disposes its own connection from DALConn.StringCnn, so no state is shared between
' calls. AlterarSeguimentoObservacoes sends one record's follow-up text, three flags and the
' operator in a single non-query call. ListaAbertas runs a second procedure and then walks the
' returned rows. For each row it hands the list being built to Pesquisa_Cliente_Lista and attaches
' a new clsSCartas_Porte, copied column by column from that row, to the client object it gets
' back.
Imports Classes
Imports System.Data
Imports System.Data.SqlClient
Imports Transportes.Global.Common.TextFormat

Partial Public Class dalCartas_Porte
    Inherits dalBase


    ''' <summary>
    ''' Updates the record identified by ID and returns nothing. The row count from ExecuteNonQuery
    ''' is discarded, so an ID that matches no row passes silently unless the procedure itself
    ''' raises an error.
    ''' </summary>
    Public Sub AlterarSeguimentoObservacoes(ID As String, Observacoes As String, Erro_Faturacao As Boolean, AcompanhamentoManual As Boolean, EnvioUrgente As Boolean, Operador As String)

        ' Using disposes the connection and the command even when the procedure throws, so the
        ' exception reaches the caller with the connection already released.
        Using cnn As New SqlClient.SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using cmd As New SqlClient.SqlCommand("Alterar_CP_Seguimento_ObservacoesXPTO", cnn)
                cmd.CommandType = CommandType.StoredProcedure
                ' ID must be GUID text, for example the usual hyphenated form. New Guid throws
                ' FormatException on any other text and ArgumentNullException on Nothing, before
                ' the command is executed.
                cmd.Parameters.AddWithValue("@ID", New Guid(ID))
                ' If Observacoes or Operador is Nothing, DBNull.Value is sent instead.
                ' DBNull.Value is needed for NULL to reach the procedure.
                cmd.Parameters.AddWithValue("@Seguimento_Observacoes", If(CObj(Observacoes), DBNull.Value))
                ' The three Boolean flags have no Nothing case, so AddWithValue always sends them
                ' as bit values.
                cmd.Parameters.AddWithValue("@Erro_Faturacao", Erro_Faturacao)
                cmd.Parameters.AddWithValue("@AcompanhamentoManual", AcompanhamentoManual)
                cmd.Parameters.AddWithValue("@EnvioUrgente", EnvioUrgente)
                cmd.Parameters.AddWithValue("@Operador", If(CObj(Operador), DBNull.Value))
                cmd.ExecuteNonQuery()
            End Using
            cnn.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Returns a new list on every call. The list is empty when the procedure yields no rows or a
    ''' number of result sets other than one; otherwise it holds whatever Pesquisa_Cliente_Lista
    ''' placed in it.
    ''' </summary>
    Public Function ListaAbertas() As List(Of clsCliente_Cartas_Porte)


        ' The function name doubles as the return variable. It must exist before the loop because
        ' Pesquisa_Cliente_Lista receives it for every row.
        ListaAbertas = New List(Of clsCliente_Cartas_Porte)

        Using dsListadoBase As New DataSet
            Using cnn As New SqlClient.SqlConnection(DALConn.StringCnn)
                cnn.Open()

                Using da As New SqlClient.SqlDataAdapter("ver_Cartas_Porte_Clientes_Abertas", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    ' Fill puts each result set of the procedure into its own table. The
                    ' connection is closed before any row is mapped, so the mapping below works
                    ' only on the in-memory copy.
                    da.Fill(dsListadoBase)
                End Using

                cnn.Close()
            End Using

            ' dsListadoBase is created with New above, so the count check is what decides. A
            ' procedure that returns two result sets would skip every row and return an empty
            ' list.
            If Not dsListadoBase Is Nothing _
            AndAlso dsListadoBase.Tables.Count = 1 _
           Then

                'Preencher a coleção
                For Each dr As DataRow In dsListadoBase.Tables(0).Rows

                    'Cliente
                    Dim clientePT As clsCliente_Cartas_Porte = Pesquisa_Cliente_Lista(ListaAbertas, dr.Item("username"), dr)

                    Dim cp As New clsSCartas_Porte

                    ' The record is attached to the client before its fields are set. If a later
                    ' column read throws, the client's Cartas_Porte has already gained an entry
                    ' that is only partly filled.
                    clientePT.Cartas_Porte.Add(cp)

                    ' *** Campos tabela: Cartas_Porte
                    cp.ID = IIf(dr.Item("ID") Is DBNull.Value, Nothing, dr.Item("ID").ToString)
                    ' IIf evaluates both branches, so dr.Item is read for every column, NULL or
                    ' not. Each named column must exist in the result set, or dr.Item throws
                    ' ArgumentException. The ID line above stores the value's string form, while
                    ' this line and the ones after it pass the raw column value through.
                    cp.CartaPorte = IIf(dr.Item("CartaPorte") Is DBNull.Value, Nothing, dr.Item("CartaPorte"))
                    cp.Carta_Porte = IIf(dr.Item("Carta_Porte") Is DBNull.Value, Nothing, dr.Item("Carta_Porte"))
                    cp.Serie = IIf(dr.Item("Serie") Is DBNull.Value, Nothing, dr.Item("Serie"))
                    cp.Utilizador = IIf(dr.Item("Utilizador") Is DBNull.Value, Nothing, dr.Item("Utilizador"))
                    cp.Cliente = IIf(dr.Item("Cliente") Is DBNull.Value, Nothing, dr.Item("Cliente"))
                    cp.Servico = IIf(dr.Item("Servico") Is DBNull.Value, Nothing, dr.Item("Servico"))

                    cp.De = IIf(dr.Item("De") Is DBNull.Value, Nothing, dr.Item("De"))
                    cp.NomeRemetente = IIf(dr.Item("NomeRemetente") Is DBNull.Value, Nothing, dr.Item("NomeRemetente"))
                    cp.TelefoneRemetente = IIf(dr.Item("TelefoneRemetente") Is DBNull.Value, Nothing, dr.Item("TelefoneRemetente"))
                    cp.Morada1Remetente = IIf(dr.Item("Morada1Remetente") Is DBNull.Value, Nothing, dr.Item("Morada1Remetente"))
                    cp.Morada2Remetente = IIf(dr.Item("Morada2Remetente") Is DBNull.Value, Nothing, dr.Item("Morada2Remetente"))
                    cp.CodigoPostalRemetente = IIf(dr.Item("CodigoPostalRemetente") Is DBNull.Value, Nothing, dr.Item("CodigoPostalRemetente"))
                    cp.CidadeRemetente = IIf(dr.Item("CidadeRemetente") Is DBNull.Value, Nothing, dr.Item("CidadeRemetente"))
                    cp.PaisRemetente = IIf(dr.Item("PaisRemetente") Is DBNull.Value, Nothing, dr.Item("PaisRemetente"))
                    cp.USA_EstadoRemetente = IIf(dr.Item("USA_EstadoRemetente") Is DBNull.Value, Nothing, dr.Item("USA_EstadoRemetente"))
                    cp.Para = IIf(dr.Item("Para") Is DBNull.Value, Nothing, dr.Item("Para"))
                    cp.NomeDestinatario = IIf(dr.Item("NomeDestinatario") Is DBNull.Value, Nothing, dr.Item("NomeDestinatario"))
                    cp.TelefoneDestinatario = IIf(dr.Item("TelefoneDestinatario") Is DBNull.Value, Nothing, dr.Item("TelefoneDestinatario"))
                    cp.Morada1Destinatario = IIf(dr.Item("Morada1Destinatario") Is DBNull.Value, Nothing, dr.Item("Morada1Destinatario"))
                    cp.Morada2Destinatario = IIf(dr.Item("Morada2Destinatario") Is DBNull.Value, Nothing, dr.Item("Morada2Destinatario"))
                    cp.CodigoPostalDestinatario = IIf(dr.Item("CodigoPostalDestinatario") Is DBNull.Value, Nothing, dr.Item("CodigoPostalDestinatario"))
                    cp.CidadeDestinatario = IIf(dr.Item("CidadeDestinatario") Is DBNull.Value, Nothing, dr.Item("CidadeDestinatario"))
                    cp.PaisDestinatario = IIf(dr.Item("PaisDestinatario") Is DBNull.Value, Nothing, dr.Item("PaisDestinatario"))
                    cp.USA_EstadoDestinatario = IIf(dr.Item("USA_EstadoDestinatario") Is DBNull.Value, Nothing, dr.Item("USA_EstadoDestinatario"))
                    cp.Tipo_Destinatario = IIf(dr.Item("Tipo_Destinatario") Is DBNull.Value, Nothing, dr.Item("Tipo_Destinatario"))
                    cp.Contra_Reembolso = IIf(dr.Item("Contra_Reembolso") Is DBNull.Value, Nothing, dr.Item("Contra_Reembolso"))
                    ' IIf returns Object, so a NULL column assigns Nothing, and a value-typed
                    ' property turns that into its type's default. If Valor is numeric, a NULL
                    ' Valor and a stored 0 both end up as 0, and later code cannot tell them
                    ' apart.
                    cp.Valor = IIf(dr.Item("Valor") Is DBNull.Value, Nothing, dr.Item("Valor"))
                    cp.Contra_Reembolso_Valor = IIf(dr.Item("Contra_Reembolso_Valor") Is DBNull.Value, Nothing, dr.Item("Contra_Reembolso_Valor"))
                    cp.Contra_Reembolso_Percentagem = IIf(dr.Item("Contra_Reembolso_Percentagem") Is DBNull.Value, Nothing, dr.Item("Contra_Reembolso_Percentagem"))
                    cp.paga_observacoes = IIf(dr.Item("paga_observacoes") Is DBNull.Value, Nothing, dr.Item("paga_observacoes"))
                    cp.Empresa_Externa = IIf(dr.Item("Empresa_Externa") Is DBNull.Value, Nothing, dr.Item("Empresa_Externa"))
                    cp.Num_Carta_Porte_Ext = IIf(dr.Item("Num_Carta_Porte_Ext") Is DBNull.Value, Nothing, dr.Item("Num_Carta_Porte_Ext"))
                    cp.Servico_Ext = IIf(dr.Item("Servico_Ext") Is DBNull.Value, Nothing, dr.Item("Servico_Ext"))
                    cp.Total_Pacotes = IIf(dr.Item("Total_Pacotes") Is DBNull.Value, Nothing, dr.Item("Total_Pacotes"))
                    cp.Total_Kgs = IIf(dr.Item("Total_Kgs") Is DBNull.Value, Nothing, dr.Item("Total_Kgs"))
                    cp.Relacao = IIf(dr.Item("Relacao") Is DBNull.Value, Nothing, dr.Item("Relacao"))
                    cp.Taxa_Combustivel = IIf(dr.Item("Taxa_Combustivel") Is DBNull.Value, Nothing, dr.Item("Taxa_Combustivel"))
                    cp.Taxa_Combustivel_Desconto = IIf(dr.Item("Taxa_Combustivel_Desconto") Is DBNull.Value, Nothing, dr.Item("Taxa_Combustivel_Desconto"))
                    cp.Total = IIf(dr.Item("Total") Is DBNull.Value, Nothing, dr.Item("Total"))
                    ' If Data is a Date property, a NULL column becomes midnight on 1 January of
                    ' year 1, not an empty value.
                    cp.Data = IIf(dr.Item("Data") Is DBNull.Value, Nothing, dr.Item("Data"))
                    cp.Estado = IIf(dr.Item("Estado") Is DBNull.Value, Nothing, dr.Item("Estado"))
                    cp.Hora_Fecho = IIf(dr.Item("Hora_Fecho") Is DBNull.Value, Nothing, dr.Item("Hora_Fecho"))
                    cp.validacao = IIf(dr.Item("validacao") Is DBNull.Value, Nothing, dr.Item("validacao"))
                    cp.Tipo = IIf(dr.Item("Tipo") Is DBNull.Value, Nothing, dr.Item("Tipo"))
                    cp.Pri_NumDoc = IIf(dr.Item("Pri_NumDoc") Is DBNull.Value, Nothing, dr.Item("Pri_NumDoc"))
                    cp.Pri_TipoDoc = IIf(dr.Item("Pri_TipoDoc") Is DBNull.Value, Nothing, dr.Item("Pri_TipoDoc"))
                    cp.Pri_Serie = IIf(dr.Item("Pri_Serie") Is DBNull.Value, Nothing, dr.Item("Pri_Serie"))
                    cp.Pri_Filial = IIf(dr.Item("Pri_Filial") Is DBNull.Value, Nothing, dr.Item("Pri_Filial"))
                    cp.Tipo_Pacote = IIf(dr.Item("Tipo_Pacote") Is DBNull.Value, Nothing, dr.Item("Tipo_Pacote"))
                    cp.Pedido_Documento = IIf(dr.Item("Pedido_Documento") Is DBNull.Value, Nothing, dr.Item("Pedido_Documento"))
                    cp.Pedido_Documento_Observacoes = IIf(dr.Item("Pedido_Documento_Observacoes") Is DBNull.Value, Nothing, dr.Item("Pedido_Documento_Observacoes"))
                    cp.Forma_Irregular = IIf(dr.Item("Forma_Irregular") Is DBNull.Value, Nothing, dr.Item("Forma_Irregular"))
                    cp.Valor_Forma_Irregular = IIf(dr.Item("Valor_Forma_Irregular") Is DBNull.Value, Nothing, dr.Item("Valor_Forma_Irregular"))
                    cp.Seguro = IIf(dr.Item("Seguro") Is DBNull.Value, Nothing, dr.Item("Seguro"))
                    cp.Valor_Mercadoria = IIf(dr.Item("Valor_Mercadoria") Is DBNull.Value, Nothing, dr.Item("Valor_Mercadoria"))
                    cp.Seguro_Valor = IIf(dr.Item("Seguro_Valor") Is DBNull.Value, Nothing, dr.Item("Seguro_Valor"))
                    cp.Seguro_Desconto = IIf(dr.Item("Seguro_Desconto") Is DBNull.Value, Nothing, dr.Item("Seguro_Desconto"))
                    cp.Recolha_Entrega = IIf(dr.Item("Recolha_Entrega") Is DBNull.Value, Nothing, dr.Item("Recolha_Entrega"))

                    ' Recolha_Pacotes is the last column copied. Any other column in the result
                    ' set is ignored, so a new column reaches the object only if it is read here
                    ' by name.
                    cp.Recolha_Pacotes = IIf(dr.Item("Recolha_Pacotes") Is DBNull.Value, Nothing, dr.Item("Recolha_Pacotes"))

                Next dr
            End If
        End Using
    End Function

End Class
