' Reads the rows returned by the stored procedure ver_Cartas_Porte_Cliente_EL for an optional
' company and service filter, and turns them into client objects that each carry a list of
' consignment note objects. The procedure fills a DataTable while a SQL connection is open, and
' that connection is closed before any row is converted. Each row is passed, with its username and
' the growing result list, to Pesquisa_Cliente_Lista. The object that method returns then receives
' a new clsSCartas_Porte, which is filled field by field from the same row, with DBNull columns
' becoming Nothing.
Imports Classes
Imports Classes.clsCartas_Porte
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports VistaDB

Partial Public Class dalCartas_Porte
    Inherits dalBase

#Region "Common"
    ''' <summary>
    ''' Returns an empty list when the procedure yields no rows. SQL or connection errors reach the
    ''' caller, while the Using blocks still dispose of the adapter, the connection and the table.
    ''' </summary>
    Public Function Ver_CP_Espera_Levantamento(Empresa As String, Servico As String) As List(Of Classes.clsCliente_Cartas_Porte)
        ' Lista is handed to every Pesquisa_Cliente_Lista call, so that method sees whatever
        ' earlier rows left in it.
        Dim Lista As New List(Of Classes.clsCliente_Cartas_Porte)
        ' The table outlives the connection block because the rows are read from it after the
        ' connection is released; it is disposed only after the loop ends.
        Using TabelaEL As New DataTable
            Using cn As New SqlConnection(DALConn.StringCnn)
                cn.Open()
                ' The command text is a procedure name, which works only because CommandType is
                ' set to StoredProcedure on the next line, before Fill runs.
                Using da As New SqlDataAdapter("ver_Cartas_Porte_Cliente_EL", cn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    ' String.IsNullOrEmpty sends both Nothing and a zero-length value as DBNull,
                    ' so callers cannot pass an empty string as a filter. What a null filter means
                    ' is decided by the procedure.
                    da.SelectCommand.Parameters.AddWithValue("@Empresa", If(String.IsNullOrEmpty(Empresa), DBNull.Value, Empresa))
                    ' Same rule as Empresa: an absent or empty service becomes a null parameter.
                    da.SelectCommand.Parameters.AddWithValue("@Servico", If(String.IsNullOrEmpty(Servico), DBNull.Value, Servico))
                    ' The connection is already open, so Fill uses it as is and leaves it open
                    ' afterwards.
                    da.Fill(TabelaEL)
                End Using
                ' Closing here means all of the row mapping below runs without holding a database
                ' connection.
                cn.Close()
            End Using
            If TabelaEL IsNot Nothing Then
                ' Each row produces exactly one new note object, whichever client object it ends
                ' up attached to.
                For Each rowEL As DataRow In TabelaEL.Rows
                    ' The username value is passed raw, without the DBNull check used for the
                    ' fields below. The whole row is passed too, so the lookup method has every
                    ' column available.
                    Dim objEL = Pesquisa_Cliente_Lista(Lista, rowEL("username"), rowEL)
                    Dim objCP As New clsSCartas_Porte
                    ' The note is attached before its fields are set, and the With block below
                    ' fills this same variable.
                    objEL.Cartas_Porte.Add(objCP)
                    With objCP
                        ' ID is the only column converted with ToString. Every other column is
                        ' assigned as the raw object value and relies on Visual Basic's implicit
                        ' conversion to the property's type.
                        .ID = If(rowEL("ID") Is DBNull.Value, Nothing, rowEL("ID").ToString)
                        ' Every column named from here on must exist in the procedure's result
                        ' set, otherwise the DataRow indexer throws and the whole call fails.
                        ' Where a property is a value type, assigning Nothing yields its default,
                        ' such as 0 or False, so a null column looks the same as a stored zero.
                        .CartaPorte = If(rowEL("CartaPorte") Is DBNull.Value, Nothing, rowEL("CartaPorte"))
                        .Carta_Porte = If(rowEL("Carta_Porte") Is DBNull.Value, Nothing, rowEL("Carta_Porte"))
                        .Serie = If(rowEL("Serie") Is DBNull.Value, Nothing, rowEL("Serie"))
                        .Utilizador = If(rowEL("Utilizador") Is DBNull.Value, Nothing, rowEL("Utilizador"))
                        .Cliente = If(rowEL("Cliente") Is DBNull.Value, Nothing, rowEL("Cliente"))
                        .Servico = If(rowEL("Servico") Is DBNull.Value, Nothing, rowEL("Servico"))
                        .De = If(rowEL("De") Is DBNull.Value, Nothing, rowEL("De"))
                        .NomeRemetente = If(rowEL("NomeRemetente") Is DBNull.Value, Nothing, rowEL("NomeRemetente"))
                        .TelefoneRemetente = If(rowEL("TelefoneRemetente") Is DBNull.Value, Nothing, rowEL("TelefoneRemetente"))
                        .Morada1Remetente = If(rowEL("Morada1Remetente") Is DBNull.Value, Nothing, rowEL("Morada1Remetente"))
                        .Morada2Remetente = If(rowEL("Morada2Remetente") Is DBNull.Value, Nothing, rowEL("Morada2Remetente"))
                        .CodigoPostalRemetente = If(rowEL("CodigoPostalRemetente") Is DBNull.Value, Nothing, rowEL("CodigoPostalRemetente"))
                        .CidadeRemetente = If(rowEL("CidadeRemetente") Is DBNull.Value, Nothing, rowEL("CidadeRemetente"))
                        .PaisRemetente = If(rowEL("PaisRemetente") Is DBNull.Value, Nothing, rowEL("PaisRemetente"))
                        .USA_EstadoRemetente = If(rowEL("USA_EstadoRemetente") Is DBNull.Value, Nothing, rowEL("USA_EstadoRemetente"))
                        .Para = If(rowEL("Para") Is DBNull.Value, Nothing, rowEL("Para"))
                        .NomeDestinatario = If(rowEL("NomeDestinatario") Is DBNull.Value, Nothing, rowEL("NomeDestinatario"))
                        .TelefoneDestinatario = If(rowEL("TelefoneDestinatario") Is DBNull.Value, Nothing, rowEL("TelefoneDestinatario"))
                        .Morada1Destinatario = If(rowEL("Morada1Destinatario") Is DBNull.Value, Nothing, rowEL("Morada1Destinatario"))
                        .Morada2Destinatario = If(rowEL("Morada2Destinatario") Is DBNull.Value, Nothing, rowEL("Morada2Destinatario"))
                        .CodigoPostalDestinatario = If(rowEL("CodigoPostalDestinatario") Is DBNull.Value, Nothing, rowEL("CodigoPostalDestinatario"))
                        .CidadeDestinatario = If(rowEL("CidadeDestinatario") Is DBNull.Value, Nothing, rowEL("CidadeDestinatario"))
                        .PaisDestinatario = If(rowEL("PaisDestinatario") Is DBNull.Value, Nothing, rowEL("PaisDestinatario"))
                        .USA_EstadoDestinatario = If(rowEL("USA_EstadoDestinatario") Is DBNull.Value, Nothing, rowEL("USA_EstadoDestinatario"))
                        .Tipo_Destinatario = If(rowEL("Tipo_Destinatario") Is DBNull.Value, Nothing, rowEL("Tipo_Destinatario"))
                        ' The payment, weight, fee and total columns follow the same pattern. If
                        ' their properties are numeric, a null Valor or Total arrives as 0 rather
                        ' than as a missing amount.
                        .Contra_Reembolso = If(rowEL("Contra_Reembolso") Is DBNull.Value, Nothing, rowEL("Contra_Reembolso"))
                        .Valor = If(rowEL("Valor") Is DBNull.Value, Nothing, rowEL("Valor"))
                        .Contra_Reembolso_Valor = If(rowEL("Contra_Reembolso_Valor") Is DBNull.Value, Nothing, rowEL("Contra_Reembolso_Valor"))
                        .Contra_Reembolso_Percentagem = If(rowEL("Contra_Reembolso_Percentagem") Is DBNull.Value, Nothing, rowEL("Contra_Reembolso_Percentagem"))
                        .paga_observacoes = If(rowEL("paga_observacoes") Is DBNull.Value, Nothing, rowEL("paga_observacoes"))
                        .Empresa_Externa = If(rowEL("Empresa_Externa") Is DBNull.Value, Nothing, rowEL("Empresa_Externa"))
                        .Num_Carta_Porte_Ext = If(rowEL("Num_Carta_Porte_Ext") Is DBNull.Value, Nothing, rowEL("Num_Carta_Porte_Ext"))
                        .Servico_Ext = If(rowEL("Servico_Ext") Is DBNull.Value, Nothing, rowEL("Servico_Ext"))
                        .Total_Pacotes = If(rowEL("Total_Pacotes") Is DBNull.Value, Nothing, rowEL("Total_Pacotes"))
                        .Total_Kgs = If(rowEL("Total_Kgs") Is DBNull.Value, Nothing, rowEL("Total_Kgs"))
                        .Relacao = If(rowEL("Relacao") Is DBNull.Value, Nothing, rowEL("Relacao"))
                        .Taxa_Combustivel = If(rowEL("Taxa_Combustivel") Is DBNull.Value, Nothing, rowEL("Taxa_Combustivel"))
                        .Taxa_Combustivel_Desconto = If(rowEL("Taxa_Combustivel_Desconto") Is DBNull.Value, Nothing, rowEL("Taxa_Combustivel_Desconto"))
                        .Total = If(rowEL("Total") Is DBNull.Value, Nothing, rowEL("Total"))
                        ' If Data is a Date property, a null column becomes the type's default
                        ' date instead of staying empty.
                        .Data = If(rowEL("Data") Is DBNull.Value, Nothing, rowEL("Data"))
                        .Estado = If(rowEL("Estado") Is DBNull.Value, Nothing, rowEL("Estado"))
                        .Hora_Fecho = If(rowEL("Hora_Fecho") Is DBNull.Value, Nothing, rowEL("Hora_Fecho"))
                        .validacao = If(rowEL("validacao") Is DBNull.Value, Nothing, rowEL("validacao"))
                        .Tipo = If(rowEL("Tipo") Is DBNull.Value, Nothing, rowEL("Tipo"))
                        ' The Pri_ document columns are copied as stored, with no check that they
                        ' agree with each other.
                        .Pri_NumDoc = If(rowEL("Pri_NumDoc") Is DBNull.Value, Nothing, rowEL("Pri_NumDoc"))
                        .Pri_TipoDoc = If(rowEL("Pri_TipoDoc") Is DBNull.Value, Nothing, rowEL("Pri_TipoDoc"))
                        .Pri_Serie = If(rowEL("Pri_Serie") Is DBNull.Value, Nothing, rowEL("Pri_Serie"))
                        .Pri_Filial = If(rowEL("Pri_Filial") Is DBNull.Value, Nothing, rowEL("Pri_Filial"))
                        .Tipo_Pacote = If(rowEL("Tipo_Pacote") Is DBNull.Value, Nothing, rowEL("Tipo_Pacote"))
                        .Pedido_Documento = If(rowEL("Pedido_Documento") Is DBNull.Value, Nothing, rowEL("Pedido_Documento"))
                        .Pedido_Documento_Observacoes = If(rowEL("Pedido_Documento_Observacoes") Is DBNull.Value, Nothing, rowEL("Pedido_Documento_Observacoes"))
                        .Forma_Irregular = If(rowEL("Forma_Irregular") Is DBNull.Value, Nothing, rowEL("Forma_Irregular"))
                        .Valor_Forma_Irregular = If(rowEL("Valor_Forma_Irregular") Is DBNull.Value, Nothing, rowEL("Valor_Forma_Irregular"))
                        .Seguro = If(rowEL("Seguro") Is DBNull.Value, Nothing, rowEL("Seguro"))
                        .Valor_Mercadoria = If(rowEL("Valor_Mercadoria") Is DBNull.Value, Nothing, rowEL("Valor_Mercadoria"))
                        .Seguro_Valor = If(rowEL("Seguro_Valor") Is DBNull.Value, Nothing, rowEL("Seguro_Valor"))
                        .Seguro_Desconto = If(rowEL("Seguro_Desconto") Is DBNull.Value, Nothing, rowEL("Seguro_Desconto"))
                        .Recolha_Entrega = If(rowEL("Recolha_Entrega") Is DBNull.Value, Nothing, rowEL("Recolha_Entrega"))
                        .Recolha_Pacotes = If(rowEL("Recolha_Pacotes") Is DBNull.Value, Nothing, rowEL("Recolha_Pacotes"))
                    End With
                Next rowEL
            End If
        End Using
        ' The list holds only the client objects that Pesquisa_Cliente_Lista placed in it, and the
        ' notes sit inside those objects rather than in the list itself.
        Return Lista
    End Function
#End Region

End Class
