' Saves and deletes carta de porte records through stored procedures. Inserir opens its own
' SqlConnection and transaction, optionally saves the access point address through dalMoradas on
' that same transaction, and then calls Inserir_Carta_Porte with the record's fields and its
' packages as XML. The numbers and ID the procedure returns are copied back into the caller's
' object before commit. Eliminar calls Eliminar_Carta_Porte through the Enterprise Library
' Database in DALConn.defaultDB, with no transaction shared with Inserir.
Imports Classes
Imports System.Data.SqlClient
Imports Transportes.Global.Common.TextFormat

Imports System.Linq
Imports System.Security.SecurityElement
Imports Microsoft.Practices.EnterpriseLibrary.Data

Partial Public Class dalCartas_Porte
    Inherits DAL.dalBase

#Region "Base de Dados"
#Region "Inserir"
    ''' <summary>
    ''' The object is passed ByRef and changed in place: after the call its Serie, Carta_Porte, ID
    ''' and CartaPorte hold what the procedure returned. Callers should read those fields back
    ''' rather than keep values they set beforehand.
    ''' </summary>
    Public Sub Inserir(ByRef umaCarta_Porte As clsCartas_Porte)
        Using Conn As New SqlConnection(DALConn.StringCnn)
            Conn.Open()
            ' The address save and the insert share this transaction, so both are kept or neither
            ' is. If anything throws before Commit, disposing the uncommitted SqlTransaction rolls
            ' back the saved address as well.
            Using tr = Conn.BeginTransaction
                ' The address is saved only when an access point ID is present, and before the
                ' insert. An empty or Nothing AccessPointID skips dalMoradas entirely.
                If Not String.IsNullOrEmpty(umaCarta_Porte.AccessPointID) Then
                    With dalMoradas.GetInstance
                        .Gravar(umaCarta_Porte.AccessPointMorada, Conn, tr)
                    End With
                End If

                ' The command must be given tr. SqlClient refuses to run a command on a connection
                ' with a pending transaction unless that transaction is set on it.
                Using cmd As New SqlCommand("Inserir_Carta_Porte", Conn, tr)
                    cmd.CommandType = CommandType.StoredProcedure

                    Dim NCarta_Porte As SqlParameter
                    NCarta_Porte = New SqlParameter("@CartaPorte", SqlDbType.VarChar, 20)
                    NCarta_Porte.Value = If(Not String.IsNullOrEmpty(umaCarta_Porte.CartaPorte), umaCarta_Porte.CartaPorte, DBNull.Value)
                    ' With no CartaPorte the parameter is output only, sent as DBNull, and the
                    ' procedure supplies the value. With a value it is InputOutput, so the
                    ' procedure may still replace it. The size 20 also caps the returned string.
                    NCarta_Porte.Direction = If(String.IsNullOrEmpty(umaCarta_Porte.CartaPorte), ParameterDirection.Output, ParameterDirection.InputOutput)

                    Dim Carta_Porte As SqlParameter
                    Carta_Porte = New SqlParameter("@Carta_Porte", SqlDbType.Int)
                    Carta_Porte.Value = umaCarta_Porte.Carta_Porte
                    ' The direction follows Serie, not this field. For example, Serie = "" makes
                    ' both @Carta_Porte and @Serie output only, so the number and series come from
                    ' the procedure. With Serie = "A", the given number and series are sent and
                    ' may come back changed.
                    Carta_Porte.Direction = If(String.IsNullOrEmpty(umaCarta_Porte.Serie), ParameterDirection.Output, ParameterDirection.InputOutput)

                    Dim Serie As SqlParameter
                    Serie = New SqlParameter("@Serie", SqlDbType.NVarChar, 5)
                    Serie.Value = If(Not String.IsNullOrEmpty(umaCarta_Porte.Serie), umaCarta_Porte.Serie, DBNull.Value)
                    Serie.Direction = If(String.IsNullOrEmpty(umaCarta_Porte.Serie), ParameterDirection.Output, ParameterDirection.InputOutput)

                    Dim ID As SqlParameter
                    ID = New SqlParameter("@ID", SqlDbType.UniqueIdentifier)
                    ' Output only; the uniqueidentifier it returns is stored as text in
                    ' umaCarta_Porte.ID after execution.
                    ID.Direction = ParameterDirection.Output

                    cmd.Parameters.Add(NCarta_Porte)
                    cmd.Parameters.Add(Carta_Porte)
                    cmd.Parameters.Add(Serie)
                    cmd.Parameters.Add(ID)
                    ' Each optional text field sends DBNull when it is Nothing or "". IIf
                    ' evaluates both branches and returns Object, so AddWithValue infers the SQL
                    ' type from whichever value is chosen.
                    cmd.Parameters.AddWithValue("@Utilizador", IIf(String.IsNullOrEmpty(umaCarta_Porte.Utilizador), DBNull.Value, umaCarta_Porte.Utilizador))
                    cmd.Parameters.AddWithValue("@Cliente", IIf(String.IsNullOrEmpty(umaCarta_Porte.Cliente), DBNull.Value, umaCarta_Porte.Cliente))
                    cmd.Parameters.AddWithValue("@Servico", IIf(String.IsNullOrEmpty(umaCarta_Porte.Servico), DBNull.Value, umaCarta_Porte.Servico))
                    ' Unlike its neighbours, an empty @De is sent as "" rather than NULL. The same
                    ' holds for @Para and the three insurance text fields further down.
                    cmd.Parameters.AddWithValue("@De", IIf(String.IsNullOrEmpty(umaCarta_Porte.De), "", umaCarta_Porte.De))
                    cmd.Parameters.AddWithValue("@NomeRemetente", IIf(String.IsNullOrEmpty(umaCarta_Porte.NomeRemetente), DBNull.Value, umaCarta_Porte.NomeRemetente))
                    cmd.Parameters.AddWithValue("@TelefoneRemetente", IIf(String.IsNullOrEmpty(umaCarta_Porte.TelefoneRemetente), DBNull.Value, umaCarta_Porte.TelefoneRemetente))
                    cmd.Parameters.AddWithValue("@Morada1Remetente", IIf(String.IsNullOrEmpty(umaCarta_Porte.Morada1Remetente), DBNull.Value, umaCarta_Porte.Morada1Remetente))
                    cmd.Parameters.AddWithValue("@Morada2Remetente", IIf(String.IsNullOrEmpty(umaCarta_Porte.Morada2Remetente), DBNull.Value, umaCarta_Porte.Morada2Remetente))
                    cmd.Parameters.AddWithValue("@CodigoPostalRemetente", IIf(String.IsNullOrEmpty(umaCarta_Porte.CodigoPostalRemetente), DBNull.Value, umaCarta_Porte.CodigoPostalRemetente))
                    cmd.Parameters.AddWithValue("@CidadeRemetente", IIf(String.IsNullOrEmpty(umaCarta_Porte.CidadeRemetente), DBNull.Value, umaCarta_Porte.CidadeRemetente))
                    cmd.Parameters.AddWithValue("@PaisRemetente", IIf(String.IsNullOrEmpty(umaCarta_Porte.PaisRemetente), DBNull.Value, umaCarta_Porte.PaisRemetente))
                    cmd.Parameters.AddWithValue("@USA_EstadoRemetente", IIf(String.IsNullOrEmpty(umaCarta_Porte.USA_EstadoRemetente), DBNull.Value, umaCarta_Porte.USA_EstadoRemetente))
                    cmd.Parameters.AddWithValue("@Para", IIf(String.IsNullOrEmpty(umaCarta_Porte.Para), "", umaCarta_Porte.Para))
                    cmd.Parameters.AddWithValue("@NomeDestinatario", IIf(String.IsNullOrEmpty(umaCarta_Porte.NomeDestinatario), DBNull.Value, umaCarta_Porte.NomeDestinatario))
                    cmd.Parameters.AddWithValue("@TelefoneDestinatario", IIf(String.IsNullOrEmpty(umaCarta_Porte.TelefoneDestinatario), DBNull.Value, umaCarta_Porte.TelefoneDestinatario))
                    cmd.Parameters.AddWithValue("@Morada1Destinatario", IIf(String.IsNullOrEmpty(umaCarta_Porte.Morada1Destinatario), DBNull.Value, umaCarta_Porte.Morada1Destinatario))
                    cmd.Parameters.AddWithValue("@Morada2Destinatario", IIf(String.IsNullOrEmpty(umaCarta_Porte.Morada2Destinatario), DBNull.Value, umaCarta_Porte.Morada2Destinatario))
                    cmd.Parameters.AddWithValue("@CodigoPostalDestinatario", IIf(String.IsNullOrEmpty(umaCarta_Porte.CodigoPostalDestinatario), DBNull.Value, umaCarta_Porte.CodigoPostalDestinatario))
                    cmd.Parameters.AddWithValue("@CidadeDestinatario", IIf(String.IsNullOrEmpty(umaCarta_Porte.CidadeDestinatario), DBNull.Value, umaCarta_Porte.CidadeDestinatario))
                    cmd.Parameters.AddWithValue("@PaisDestinatario", IIf(String.IsNullOrEmpty(umaCarta_Porte.PaisDestinatario), DBNull.Value, umaCarta_Porte.PaisDestinatario))
                    cmd.Parameters.AddWithValue("@USA_EstadoDestinatario", IIf(String.IsNullOrEmpty(umaCarta_Porte.USA_EstadoDestinatario), DBNull.Value, umaCarta_Porte.USA_EstadoDestinatario))
                    ' Non-string fields are passed as they are, with no null mapping, so
                    ' AddWithValue infers their SQL types from the .NET property types.
                    cmd.Parameters.AddWithValue("@Tipo_Destinatario", umaCarta_Porte.Tipo_Destinatario)
                    cmd.Parameters.AddWithValue("@Contra_Reembolso", umaCarta_Porte.Contra_Reembolso)
                    cmd.Parameters.AddWithValue("@Valor", umaCarta_Porte.Valor)
                    cmd.Parameters.AddWithValue("@paga_observacoes", IIf(String.IsNullOrEmpty(umaCarta_Porte.paga_observacoes), DBNull.Value, umaCarta_Porte.paga_observacoes))
                    cmd.Parameters.AddWithValue("@Tipo", umaCarta_Porte.Tipo)
                    cmd.Parameters.AddWithValue("@Tipo_Pacote", IIf(String.IsNullOrEmpty(umaCarta_Porte.Tipo_Pacote), DBNull.Value, umaCarta_Porte.Tipo_Pacote))
                    cmd.Parameters.AddWithValue("@Pedido_Documento", umaCarta_Porte.Pedido_Documento)
                    cmd.Parameters.AddWithValue("@Pedido_Documento_Observacoes", IIf(String.IsNullOrEmpty(umaCarta_Porte.Pedido_Documento_Observacoes), DBNull.Value, umaCarta_Porte.Pedido_Documento_Observacoes))
                    cmd.Parameters.AddWithValue("@Forma_Irregular", umaCarta_Porte.Forma_Irregular)
                    cmd.Parameters.AddWithValue("@Seguro", umaCarta_Porte.Seguro)
                    cmd.Parameters.AddWithValue("@Valor_Mercadoria", umaCarta_Porte.Valor_Mercadoria)
                    ' Conversion of this and the later fields is left to DALConn.NullValueDB
                    ' instead of the inline IIf pattern above.
                    cmd.Parameters.AddWithValue("@Data_Validacao_Seguro", DALConn.NullValueDB(umaCarta_Porte.Data_Validacao_Seguro))
                    cmd.Parameters.AddWithValue("@Tipo_Mercadoria_Seguro", IIf(String.IsNullOrEmpty(umaCarta_Porte.Tipo_Mercadoria_Seguro), "", umaCarta_Porte.Tipo_Mercadoria_Seguro))
                    cmd.Parameters.AddWithValue("@Descricao_Mercadoria_Seguro", IIf(String.IsNullOrEmpty(umaCarta_Porte.Descricao_Mercadoria_Seguro), "", umaCarta_Porte.Descricao_Mercadoria_Seguro))
                    cmd.Parameters.AddWithValue("@Validacao_Seguro_Operador", IIf(String.IsNullOrEmpty(umaCarta_Porte.Validacao_Seguro_Operador), "", umaCarta_Porte.Validacao_Seguro_Operador))
                    cmd.Parameters.AddWithValue("@Estado_Seguro", IIf(String.IsNullOrEmpty(umaCarta_Porte.Estado_Seguro), DBNull.Value, umaCarta_Porte.Estado_Seguro))
                    cmd.Parameters.AddWithValue("@Recolha_Entrega", umaCarta_Porte.Recolha_Entrega)
                    cmd.Parameters.AddWithValue("@Recolha_Pacotes", umaCarta_Porte.Recolha_Pacotes)

                    cmd.Parameters.AddWithValue("@EmailRemetente", DALConn.NullValueDB(umaCarta_Porte.EmailRemetente))
                    cmd.Parameters.AddWithValue("@EmailDestinatario", DALConn.NullValueDB(umaCarta_Porte.EmailDestinatario))
                    cmd.Parameters.AddWithValue("@ReferenciaCliente", DALConn.NullValueDB(umaCarta_Porte.ReferenciaCliente))

                    cmd.Parameters.AddWithValue("@PagamentoPortes", DALConn.NullValueDB(umaCarta_Porte.PagamentoPortes))
                    cmd.Parameters.AddWithValue("@ContaTerceiros", DALConn.NullValueDB(umaCarta_Porte.ContaTerceiros))

                    cmd.Parameters.AddWithValue("@EntregaSabado", DALConn.NullValueDB(umaCarta_Porte.EntregaSabado))
                    cmd.Parameters.AddWithValue("@AgenciaEnvialia", DALConn.NullValueDB(umaCarta_Porte.AgenciaEnvialia))

                    cmd.Parameters.AddWithValue("@AgenciaTipsa", DALConn.NullValueDB(umaCarta_Porte.AgenciaTipsa))

                    cmd.Parameters.AddWithValue("@AgenciaSV", DALConn.NullValueDB(umaCarta_Porte.AgenciaSV))

                    cmd.Parameters.AddWithValue("@ContaTerceirosCodigoPostal", DALConn.NullValueDB(umaCarta_Porte.ContaTerceirosCodigoPostal))
                    cmd.Parameters.AddWithValue("@ContaTerceirosPais", DALConn.NullValueDB(umaCarta_Porte.ContaTerceirosPais))

                    cmd.Parameters.AddWithValue("@PagamentoDespesasAlfandegarias", DALConn.NullValueDB(umaCarta_Porte.PagamentoDespesasAlfandegarias))
                    cmd.Parameters.AddWithValue("@PagamentoDespesasAlfandegariasConta", DALConn.NullValueDB(umaCarta_Porte.PagamentoDespesasAlfandegariasConta))
                    cmd.Parameters.AddWithValue("@PagamentoDespesasAlfandegariasCodigoPostal", DALConn.NullValueDB(umaCarta_Porte.PagamentoDespesasAlfandegariasCodigoPostal))
                    cmd.Parameters.AddWithValue("@PagamentoDespesasAlfandegariasPais", DALConn.NullValueDB(umaCarta_Porte.PagamentoDespesasAlfandegariasPais))

                    cmd.Parameters.AddWithValue("@CobrancaDinheiro", DALConn.NullValueDB(umaCarta_Porte.CobrancaDinheiro))

                    ' Packages travel as one XML string, one Pacote element per entry in
                    ' umaCarta_Porte.Pacotes. With packages 1 and 2 the result is
                    ' <Pacotes><Pacote><Id_Pacote>1</Id_Pacote>…</Pacote><Pacote><Id_Pacote>2</Id_Pacote>…</Pacote></Pacotes>.
                    ' An empty list still yields one empty <Pacote></Pacote>, and a Nothing list
                    ' throws. Only Descricao is escaped with SecurityElement.Escape. The numbers
                    ' are formatted with the current culture, so a weight of 2.5 may be written as
                    ' 2,5.
                    cmd.Parameters.AddWithValue("@Pacotes", String.Format("<Pacotes><Pacote>{0}</Pacote></Pacotes>",
                                                                      String.Join("</Pacote><Pacote>",
                                                                      umaCarta_Porte.Pacotes.Select(Function(x) String.Format("<Id_Pacote>{0}</Id_Pacote>" +
                                                                      "<Tipo_Pacote>{1}</Tipo_Pacote>" +
                                                                      "<Descricao>{2}</Descricao>" +
                                                                      "<Peso>{3}</Peso>" +
                                                                      "<Comprimento>{4}</Comprimento>" +
                                                                      "<Largura>{5}</Largura>" +
                                                                      "<Altura>{6}</Altura>", x.Id_Pacote, x.Tipo_Pacote, Escape(x.Descricao), x.Peso, x.Comprimento, x.Largura, x.Altura)).ToArray)))

                    ' The test is for Nothing rather than an empty string, and If short-circuits,
                    ' so only the chosen branch is evaluated.
                    cmd.Parameters.AddWithValue("@Pedido_Expedicao", If(umaCarta_Porte.Pedido_Expedicao Is Nothing, DBNull.Value, umaCarta_Porte.Pedido_Expedicao))
                    cmd.Parameters.AddWithValue("@Num_Carta_Porte_Ext", IIf(String.IsNullOrEmpty(umaCarta_Porte.Num_Carta_Porte_Ext), DBNull.Value, umaCarta_Porte.Num_Carta_Porte_Ext))
                    cmd.Parameters.AddWithValue("@ServicoFaturacao", IIf(String.IsNullOrEmpty(umaCarta_Porte.ServicoFaturacao), DBNull.Value, umaCarta_Porte.ServicoFaturacao))

                    cmd.Parameters.AddWithValue("@CodigoClienteEnvialia", IIf(String.IsNullOrEmpty(umaCarta_Porte.CodigoClienteEnvialia), DBNull.Value, umaCarta_Porte.CodigoClienteEnvialia))

                    cmd.Parameters.AddWithValue("@CodigoClienteTipsa", IIf(String.IsNullOrEmpty(umaCarta_Porte.CodigoClienteTipsa), DBNull.Value, umaCarta_Porte.CodigoClienteTipsa))

                    cmd.Parameters.AddWithValue("@DataEntregaInicial", DALConn.NullValueDB(umaCarta_Porte.DataEntregaInicial))
                    cmd.Parameters.AddWithValue("@DataEntregaFinal", DALConn.NullValueDB(umaCarta_Porte.DataEntregaFinal))

                    cmd.Parameters.AddWithValue("@GoExpressAccountCode", DALConn.NullValueDB(umaCarta_Porte.GoExpressAccountCode))

                    cmd.Parameters.AddWithValue("@CTTExpressoAuthenticationID", DALConn.NullValueDB(umaCarta_Porte.CTTExpressoAuthenticationID))
                    cmd.Parameters.AddWithValue("@CTTExpressoClientId", DALConn.NullValueDB(umaCarta_Porte.CTTExpressoClientId))
                    cmd.Parameters.AddWithValue("@CTTExpressoContractId", DALConn.NullValueDB(umaCarta_Porte.CTTExpressoContractId))
                    cmd.Parameters.AddWithValue("@CTTExpressoUserId", DALConn.NullValueDB(umaCarta_Porte.CTTExpressoUserId))

                    cmd.Parameters.AddWithValue("@FilialDestino", DALConn.NullValueDB(umaCarta_Porte.FilialDestino))
                    cmd.Parameters.AddWithValue("@Filial", DALConn.NullValueDB(umaCarta_Porte.Filial))

                    cmd.Parameters.AddWithValue("@CartaPorteRecolha", DALConn.NullValueDB(umaCarta_Porte.CartaPorteRecolha))
                    cmd.Parameters.AddWithValue("@N_Recolha", DALConn.NullValueDB(umaCarta_Porte.N_Recolha))
                    cmd.Parameters.AddWithValue("@Data_Recolha", DALConn.NullValueDB(umaCarta_Porte.Data_Recolha))

                    cmd.Parameters.AddWithValue("@DataRecolhaFinal", DALConn.NullValueDB(umaCarta_Porte.DataRecolhaFinal))
                    cmd.Parameters.AddWithValue("@DataRecolhaInicial2", DALConn.NullValueDB(umaCarta_Porte.DataRecolhaInicial2))
                    cmd.Parameters.AddWithValue("@DataRecolhaFinal2", DALConn.NullValueDB(umaCarta_Porte.DataRecolhaFinal2))

                    cmd.Parameters.AddWithValue("@UPSCustosExpedicao", DALConn.NullValueDB(umaCarta_Porte.UPSCustosExpedicao))

                    cmd.Parameters.AddWithValue("@CodigoAT", DALConn.NullValueDB(umaCarta_Porte.CodigoAT))
                    cmd.Parameters.AddWithValue("@CentroCustos", DALConn.NullValueDB(umaCarta_Porte.CentroCustos))

                    cmd.Parameters.AddWithValue("@AccessPointID", DALConn.NullValueDB(umaCarta_Porte.AccessPointID))
                    cmd.Parameters.AddWithValue("@AccessPointMoradaID", DALConn.NullValueDB(umaCarta_Porte.AccessPointMoradaID))

                    ' Output parameter values are only filled in after execution, which is why the
                    ' copy-back below must follow this call.
                    cmd.ExecuteNonQuery()

                    ' Each output is converted directly, so the procedure has to set all four. A
                    ' DBNull left in any of them makes CStr or CInt throw, and the transaction is
                    ' then rolled back.
                    umaCarta_Porte.Serie = CStr(Serie.Value)
                    umaCarta_Porte.Carta_Porte = CInt(Carta_Porte.Value)
                    umaCarta_Porte.ID = ID.Value.ToString
                    umaCarta_Porte.CartaPorte = CStr(NCarta_Porte.Value)

                End Using
                ' The caller's object is updated before Commit. If Commit itself fails, the object
                ' keeps numbers and an ID that were never stored.
                tr.Commit()
            End Using
        End Using
    End Sub
#End Region

#Region "Eliminar"


    ''' <summary>
    ''' A record is identified by the pair of number and series. This call runs on its own
    ''' connection through the Enterprise Library and is not part of any Inserir transaction.
    ''' </summary>
    Public Sub Eliminar(ByVal Carta_Porte As Integer, ByVal Serie As String)

        Using Comm As Common.DbCommand = DALConn.defaultDB.GetStoredProcCommand("Eliminar_Carta_Porte")
            DALConn.defaultDB.AddInParameter(Comm, "Carta_Porte", DbType.Int32, Carta_Porte)
            DALConn.defaultDB.AddInParameter(Comm, "Serie", DbType.String, Serie)
            ' The affected-row count that ExecuteNonQuery returns is discarded. When nothing
            ' matches the number and series, this method raises nothing itself, and the caller
            ' cannot tell whether a row was deleted.
            DALConn.defaultDB.ExecuteNonQuery(Comm)

        End Using
    End Sub


#End Region
#End Region

End Class
