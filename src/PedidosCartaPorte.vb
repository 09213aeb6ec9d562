' Stores and reads carriage-note orders through SQL Server stored procedures, reached through one
' shared instance from GetInstance. Both Inserir overloads open a connection and a transaction,
' give each order's sender and recipient addresses new GUID keys, and insert those addresses
' through dalMoradas on that transaction. Only then do they insert the order, which sends the same
' keys. ListaPendentes and ListaPendentesEmErro build each order and its two addresses from one
' result row, and RegistarErros sends the export errors of many orders back as one XML parameter.
Imports Classes
Imports Transportes.Global.Common.TextFormat
Imports System.Data.SqlClient

Public Class PedidosCartaPorte
    Inherits dalBase

    Private Shared MinhaInstancia As PedidosCartaPorte = Nothing

    ''' <summary>
    ''' Creates the instance on the first call and returns that same object on every later call.
    ''' </summary>
    Public Shared Function GetInstance() As PedidosCartaPorte
        'esta classe vai usar o desenho : Singleton 
        'Documentation:  http://en.wikipedia.org/wiki/Singleton_pattern
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New PedidosCartaPorte
        End If
        Return MinhaInstancia
    End Function
    ''' <summary>
    ''' Runs on the caller's connection and transaction, so the order row commits or rolls back
    ''' together with its addresses. Only Referencia and Observacoes pass through NullValueDB; the
    ''' other properties are sent as they stand.
    ''' </summary>
    Private Sub CarregarADPInserir(ByRef cnn As SqlConnection, ByRef trans As SqlTransaction, Pedido As PedidoCartaPorte)
        Using cmd As New SqlCommand("InserirPedidoCartaPorte", cnn, trans)
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.AddWithValue("@Cliente", Pedido.Cliente)
            cmd.Parameters.AddWithValue("@CartaPorte", Pedido.CartaPorte)
            cmd.Parameters.AddWithValue("@Referencia", NullValueDB(Pedido.Referencia))
            cmd.Parameters.AddWithValue("@Servico", Pedido.Servico)
            cmd.Parameters.AddWithValue("@MoradaRemetente", Pedido.MoradaRemetente.Morada)
            cmd.Parameters.AddWithValue("@MoradaDestinatario", Pedido.MoradaDestinatario.Morada)
            cmd.Parameters.AddWithValue("@COD", Pedido.COD)
            cmd.Parameters.AddWithValue("@DAC", Pedido.DAC)
            cmd.Parameters.AddWithValue("@Observacoes", NullValueDB(Pedido.Observacoes))

            cmd.Parameters.AddWithValue("@TipoPacote", Pedido.TipoPacote)
            cmd.Parameters.AddWithValue("@DescricaoVolumes", Pedido.DescricaoVolumes)
            cmd.Parameters.AddWithValue("@NCaixas", Pedido.NCaixas)
            cmd.Parameters.AddWithValue("@PesoTotal", Pedido.PesoTotal)
            cmd.Parameters.AddWithValue("@Comprimento", Pedido.Comprimento)
            cmd.Parameters.AddWithValue("@Largura", Pedido.Largura)
            cmd.Parameters.AddWithValue("@Altura", Pedido.Altura)

            cmd.ExecuteNonQuery()
        End Using
    End Sub
    ''' <summary>
    ''' Commit comes after the loop, so an exception on any order skips it, and disposing the
    ''' uncommitted transaction rolls back every address and order already inserted for the whole
    ''' list. An empty list commits an empty transaction.
    ''' </summary>
    Public Sub Inserir(Lista As List(Of PedidoCartaPorte))
        Dim oMoradas As dalMoradas = dalMoradas.GetInstance()
        Using cn As New SqlConnection(DALConn.StringCnn)
            cn.Open()
            Using trans As SqlTransaction = cn.BeginTransaction()
                For Each Pedido As PedidoCartaPorte In Lista
                    ' The GUID is written onto the caller's address object before the insert and
                    ' stays there even if the transaction later rolls back. It is also the key the
                    ' order row sends.
                    Pedido.MoradaRemetente.Morada = Guid.NewGuid()
                    oMoradas.Inserir(Pedido.MoradaRemetente, cn, trans)

                    Pedido.MoradaDestinatario.Morada = Guid.NewGuid()
                    oMoradas.Inserir(Pedido.MoradaDestinatario, cn, trans)

                    CarregarADPInserir(cn, trans, Pedido)

                Next 'nextpedido

                trans.Commit()
                cn.Close()

            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Same steps and order as the list overload, for one order: sender address, recipient address,
    ''' then the order.
    ''' </summary>
    Public Sub Inserir(Pedido As PedidoCartaPorte)
        Dim oMoradas As dalMoradas = dalMoradas.GetInstance()
        Using cn As New SqlConnection(DALConn.StringCnn)
            cn.Open()
            Using trans As SqlTransaction = cn.BeginTransaction()

                Pedido.MoradaRemetente.Morada = Guid.NewGuid()
                oMoradas.Inserir(Pedido.MoradaRemetente, cn, trans)

                Pedido.MoradaDestinatario.Morada = Guid.NewGuid()
                oMoradas.Inserir(Pedido.MoradaDestinatario, cn, trans)

                CarregarADPInserir(cn, trans, Pedido)

                trans.Commit()
                cn.Close()
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' The connection is closed as soon as Fill ends, and rows are mapped from memory afterwards.
    ''' With no rows the result is an empty list.
    ''' </summary>
    Public Function ListaPendentes() As List(Of PedidoCartaPorte)
        Dim Lista As List(Of PedidoCartaPorte) = Nothing

        Using dt As New DataTable
            Using cn As New SqlConnection(StringCnn)
                cn.Open()
                Using da As New SqlDataAdapter("getPedidoCartaPortePendentes", cn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.Fill(dt)
                End Using
            End Using

            If dt IsNot Nothing Then
                Lista = New List(Of PedidoCartaPorte)
                For Each oDR As DataRow In dt.Rows

                    'PEDIDO
                    Dim oPed As PedidoCartaPorte = getFicha(Of PedidoCartaPorte)(oDR, "")
                    If oPed IsNot Nothing Then

                        ' The addresses come from the same row as the order. Here getFicha gets
                        ' the property name as its second argument instead of the empty one used
                        ' for the order, and rows where the order came back as Nothing are
                        ' skipped.
                        oPed.MoradaDestinatario = getFicha(Of clsMorada)(oDR, "MoradaDestinatario")
                        oPed.MoradaRemetente = getFicha(Of clsMorada)(oDR, "MoradaRemetente")

                        Lista.Add(oPed)
                    End If
                Next
            End If
        End Using

        Return Lista
    End Function
    ''' <summary>
    ''' Same loading and mapping as ListaPendentes, but from getPedidoCartaPortePendentesEmErro.
    ''' </summary>
    Public Function ListaPendentesEmErro() As List(Of PedidoCartaPorte)
        Dim Lista As List(Of PedidoCartaPorte) = Nothing

        Using dt As New DataTable
            Using cn As New SqlConnection(StringCnn)
                cn.Open()
                Using da As New SqlDataAdapter("getPedidoCartaPortePendentesEmErro", cn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.Fill(dt)
                End Using
            End Using

            If dt IsNot Nothing Then
                Lista = New List(Of PedidoCartaPorte)
                For Each oDR As DataRow In dt.Rows

                    'PEDIDO
                    Dim oPed As PedidoCartaPorte = getFicha(Of PedidoCartaPorte)(oDR, "")
                    If oPed IsNot Nothing Then

                        oPed.MoradaDestinatario = getFicha(Of clsMorada)(oDR, "MoradaDestinatario")
                        oPed.MoradaRemetente = getFicha(Of clsMorada)(oDR, "MoradaRemetente")

                        Lista.Add(oPed)
                    End If
                Next
            End If
        End Using

        Return Lista
    End Function
    Public Sub RegistarErros(Lista As List(Of PedidoCartaPorte))

        Using cn As New SqlConnection(StringCnn)
            cn.Open()
            Using cmd As New SqlCommand("RegistarErrosConvercaoPedidosCartaPorte", cn)
                cmd.CommandType = CommandType.StoredProcedure

                ' Example: order 5 with error a<b and order 7 with error x give
                ' <PEDIDOS><PEDIDO><ID>5</ID><ERRO>a&lt;b</ERRO></PEDIDO><PEDIDO><ID>7</ID><ERRO>x</ERRO></PEDIDO></PEDIDOS>.
                ' SecurityElement.Escape keeps the error text valid inside the XML. An empty list
                ' still yields one empty PEDIDO element. All errors go in one call, with no
                ' transaction.
                cmd.Parameters.AddWithValue(
                                             "@Erros",
                                             "<PEDIDOS><PEDIDO>" + String.Join("</PEDIDO><PEDIDO>", (From x In Lista Select String.Format("<ID>{0}</ID><ERRO>{1}</ERRO>", x.ID, System.Security.SecurityElement.Escape(x.ErroExportacao))).ToArray()) + "</PEDIDO></PEDIDOS>"
                                            )
                cmd.ExecuteNonQuery()
            End Using
            cn.Close()
        End Using

    End Sub

End Class
