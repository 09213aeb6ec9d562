' Reads and writes carta de porte records in SQL Server, always through stored procedures. Some
' methods use raw SqlClient objects on DALConn.StringCnn, and others go through the Enterprise
' Library Database held in DALConn.defaultDB. getNextNumber and getFilial run inside their own
' transaction and copy output parameters back onto the clsCartas_Porte they are given.
' Serie_Defeito and NextCod can take part in a transaction the caller already has open.
' Calcular_Precos works out volumetric and total weights and asks dalServicos.Ver_Preco for a
' price per package and for the whole shipment.
Imports System.Data.Common
Imports System.Data
Imports System.Data.SqlClient
Imports Classes
Imports System.Xml.Serialization
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Common.TextFormat

Partial Public Class dalCartas_Porte
    Inherits DAL.dalBase

#Region "Singleton"

    ''' <summary>
    ''' Created lazily by GetInstance and then shared. It carries no connection or per-call state,
    ''' because every method opens and disposes its own connection.
    ''' </summary>
    Private Shared MinhaInstancia As dalCartas_Porte
    Public Shared Function GetInstance() As dalCartas_Porte
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New dalCartas_Porte()
        End If
        Return MinhaInstancia
    End Function

#End Region
    ''' <summary>
    ''' Uses getCartaPorteNextNumber to fill Serie, Carta_Porte and CartaPorte on the passed object
    ''' from output parameters. When Serie is empty, the procedure supplies the series. Otherwise
    ''' the given series is sent in, and whatever comes back replaces it.
    ''' </summary>
    Public Sub getNextNumber(ByRef umaCarta_Porte As clsCartas_Porte)
        Using cnn As New SqlConnection(DALConn.StringCnn)
            cnn.Open()
            ' The commit happens only after the output values have been copied. If ExecuteNonQuery
            ' or a conversion below throws, the Using block disposes the transaction uncommitted,
            ' so its work is rolled back.
            Using trans As SqlTransaction = cnn.BeginTransaction
                Using cmd As New SqlCommand("getCartaPorteNextNumber", cnn, trans)
                    cmd.CommandType = CommandType.StoredProcedure

                    ' Values assigned to Output-only parameters are not sent to the server. The
                    ' outputs carry results only.
                    Dim paramCodigo As New SqlParameter("@CartaPorte", SqlDbType.VarChar, 20)
                    paramCodigo.Value = umaCarta_Porte.CartaPorte

                    paramCodigo.Direction = ParameterDirection.Output
                    Dim paramC_P As New SqlParameter("@Carta_Porte", SqlDbType.Int)
                    paramC_P.Value = umaCarta_Porte.Carta_Porte
                    paramC_P.Direction = ParameterDirection.Output

                    Dim paramSerie As New SqlParameter("@Serie", SqlDbType.NVarChar, 5)
                    paramSerie.Value = If(String.IsNullOrEmpty(umaCarta_Porte.Serie), DBNull.Value, CObj(umaCarta_Porte.Serie))
                    ' An empty series goes as DBNull with direction Output, so the procedure has
                    ' to produce one. A non-empty series goes as InputOutput, so the caller's
                    ' value is the input.
                    paramSerie.Direction = If(String.IsNullOrEmpty(umaCarta_Porte.Serie), ParameterDirection.Output, ParameterDirection.InputOutput)

                    cmd.Parameters.Add(paramC_P)
                    cmd.Parameters.Add(paramSerie)
                    cmd.Parameters.Add(paramCodigo)

                    cmd.ExecuteNonQuery()

                    ' CType on a DBNull output throws InvalidCastException here. In that case the
                    ' commit below is never reached.
                    umaCarta_Porte.Serie = CType(paramSerie.Value, String)
                    umaCarta_Porte.Carta_Porte = CType(paramC_P.Value, Integer)
                    umaCarta_Porte.CartaPorte = CType(paramCodigo.Value, String)
                    trans.Commit()
                End Using
            End Using
        End Using
    End Sub

    Public Sub getFilial(ByRef umaCarta_Porte As clsCartas_Porte)
        Using cnn As New SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using trans As SqlTransaction = cnn.BeginTransaction
                Using cmd As New SqlCommand("getCartaPorteFilial", cnn, trans)
                    cmd.CommandType = CommandType.StoredProcedure

                    Dim paramCodigo As New SqlParameter("@CartaPorte", SqlDbType.VarChar, 20)
                    paramCodigo.Value = umaCarta_Porte.Num_Carta_Porte_Ext
                    paramCodigo.Direction = ParameterDirection.InputOutput

                    cmd.Parameters.Add(paramCodigo)

                    cmd.ExecuteNonQuery()

                    umaCarta_Porte.Filial = CType(paramCodigo.Value, String)
                    trans.Commit()
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Nothing is read back from ValidarCartaPorte. The caller can only learn of a failed
    ''' validation through an exception raised out of ExecuteNonQuery.
    ''' </summary>
    Public Sub Validar(umaCarta_Porte As clsCartas_Porte)
        Using cnn As New SqlConnection(DALConn.StringCnn)
            cnn.Open()

            Using cmd As New SqlCommand("ValidarCartaPorte", cnn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Carta_Porte", umaCarta_Porte.Carta_Porte)
                ' Empty or Nothing strings become DBNull, so the procedure sees NULL rather than
                ' an empty string.
                cmd.Parameters.AddWithValue("@Serie", If(String.IsNullOrEmpty(umaCarta_Porte.Serie), DBNull.Value, CObj(umaCarta_Porte.Serie)))
                cmd.Parameters.AddWithValue("@Cliente", If(String.IsNullOrEmpty(umaCarta_Porte.Cliente), DBNull.Value, CObj(umaCarta_Porte.Cliente)))
                cmd.Parameters.AddWithValue("@CodigoPostalRemetente", If(String.IsNullOrEmpty(umaCarta_Porte.CodigoPostalRemetente), DBNull.Value, CObj(umaCarta_Porte.CodigoPostalRemetente)))
                cmd.Parameters.AddWithValue("@PaisRemetente", If(String.IsNullOrEmpty(umaCarta_Porte.PaisRemetente), DBNull.Value, CObj(umaCarta_Porte.PaisRemetente)))
                cmd.Parameters.AddWithValue("@CodigoPostalDestinatario", If(String.IsNullOrEmpty(umaCarta_Porte.CodigoPostalDestinatario), DBNull.Value, CObj(umaCarta_Porte.CodigoPostalDestinatario)))
                cmd.Parameters.AddWithValue("@PaisDestinatario", If(String.IsNullOrEmpty(umaCarta_Porte.PaisDestinatario), DBNull.Value, CObj(umaCarta_Porte.PaisDestinatario)))
                cmd.Parameters.AddWithValue("@ReferenciaCliente", DALConn.NullValueDB(umaCarta_Porte.ReferenciaCliente))
                cmd.Parameters.AddWithValue("@PagamentoPortes", DALConn.NullValueDB(umaCarta_Porte.PagamentoPortes))
                cmd.Parameters.AddWithValue("@ContaTerceiros", DALConn.NullValueDB(umaCarta_Porte.ContaTerceiros))
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Parameter names are given without the @ prefix, and the Enterprise Library Database builds
    ''' the provider-specific name. Every string argument that is empty is stored as NULL.
    ''' Carta_Porte is an Integer here, unlike the update methods below.
    ''' </summary>
    Public Sub Alterar_Carta_Porte_Empresa_Ext(Serie As String, Carta_Porte As Integer, Empresa_Externa As String, Num_Carta_Porte_Ext As String, Servico_Ext As String)
        Using cnn As DbConnection = DALConn.defaultDB.CreateConnection

            cnn.Open()

            Using cmd As DbCommand = DALConn.defaultDB.GetStoredProcCommand("Alterar_Carta_Porte_Empresa_Externa")
                DALConn.defaultDB.AddInParameter(cmd, "Serie", DbType.String, If(String.IsNullOrEmpty(Serie), DBNull.Value, CObj(Serie)))
                DALConn.defaultDB.AddInParameter(cmd, "Carta_Porte", DbType.Int32, Carta_Porte)
                DALConn.defaultDB.AddInParameter(cmd, "Empresa_Externa", DbType.String, If(String.IsNullOrEmpty(Empresa_Externa), DBNull.Value, CObj(Empresa_Externa)))
                DALConn.defaultDB.AddInParameter(cmd, "Num_Carta_Porte_Ext", DbType.String, If(String.IsNullOrEmpty(Num_Carta_Porte_Ext), DBNull.Value, CObj(Num_Carta_Porte_Ext)))
                DALConn.defaultDB.AddInParameter(cmd, "Servico_Ext", DbType.String, If(String.IsNullOrEmpty(Servico_Ext), DBNull.Value, CObj(Servico_Ext)))
                DALConn.defaultDB.ExecuteNonQuery(cmd)
            End Using
        End Using
    End Sub

    Public Sub Alterar_Correos(Serie As String, Carta_Porte As String, Num_Carta_Porte_Ext As String, Id_pacote As Integer)
        Using cnn As DbConnection = DALConn.defaultDB.CreateConnection
            cnn.Open()

            Using cmd As New SqlCommand("UpdateCPExternaCorreos", cnn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Serie", Serie)
                cmd.Parameters.AddWithValue("@Carta_Porte", Carta_Porte)
                cmd.Parameters.AddWithValue("@Barcode", Num_Carta_Porte_Ext)
                cmd.Parameters.AddWithValue("@Id_Pacote", Id_pacote)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Has the same shape as Alterar_SV and differs only in the procedure it calls.
    ''' </summary>
    Public Sub Alterar_Ontime(Serie As String, Carta_Porte As String, Id_pacote As Integer)
        Using cnn As DbConnection = DALConn.defaultDB.CreateConnection
            cnn.Open()

            Using cmd As New SqlCommand("UpdateCPExternaOntime", cnn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Serie", Serie)
                cmd.Parameters.AddWithValue("@Carta_Porte", Carta_Porte)
                cmd.Parameters.AddWithValue("@Id_Pacote", Id_pacote)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Has the same shape as Alterar_Ontime and differs only in the procedure it calls.
    ''' </summary>
    Public Sub Alterar_SV(Serie As String, Carta_Porte As String, Id_pacote As Integer)
        Using cnn As DbConnection = DALConn.defaultDB.CreateConnection
            cnn.Open()

            Using cmd As New SqlCommand("UpdateCPExternaSV", cnn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Serie", Serie)
                cmd.Parameters.AddWithValue("@Carta_Porte", Carta_Porte)
                cmd.Parameters.AddWithValue("@Id_Pacote", Id_pacote)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Passes the volumetric weight unchanged. Any recalculation is left to the stored procedure.
    ''' </summary>
    Public Sub UpdateValorPesoVPacotes(Serie As String, Carta_Porte As String, volumetria As Decimal)
        Using cnn As DbConnection = DALConn.defaultDB.CreateConnection
            cnn.Open()

            Using cmd As New SqlCommand("UpdateValorPesoVPacotes", cnn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Serie", Serie)
                cmd.Parameters.AddWithValue("@Carta_Porte", Carta_Porte)
                cmd.Parameters.AddWithValue("@volumetria", volumetria)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Sends the real weight and the volumetric weight as two separate Decimal parameters.
    ''' </summary>
    Public Sub UpdateValorPesoAWB(Serie As String, Carta_Porte As String, peso As Decimal, volumetria As Decimal)
        Using cnn As DbConnection = DALConn.defaultDB.CreateConnection
            cnn.Open()

            Using cmd As New SqlCommand("UpdateValorPesoAWB", cnn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Serie", Serie)
                cmd.Parameters.AddWithValue("@Carta_Porte", Carta_Porte)
                cmd.Parameters.AddWithValue("@peso", peso)
                cmd.Parameters.AddWithValue("@volumetria", volumetria)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' When the procedure returns no rows, ExecuteScalar yields Nothing and the method returns an
    ''' empty string.
    ''' </summary>
    Function Serie_Defeito(Optional trans As DbTransaction = Nothing) As String

        Using cmd As DbCommand = DALConn.defaultDB.GetStoredProcCommand("ver_serie_Por_Defeito")

            ' Passing trans runs the command on that transaction's connection, so the command can
            ' see rows the caller has not yet committed.
            Dim serie As Object = If(trans Is Nothing, DALConn.defaultDB.ExecuteScalar(cmd), DALConn.defaultDB.ExecuteScalar(cmd, trans))

            Return If(serie IsNot Nothing, CStr(serie), "")

        End Using

    End Function

    Function NextCod(Serie As String, Optional trans As DbTransaction = Nothing) As Integer

        Using cmd As DbCommand = DALConn.defaultDB.GetStoredProcCommand("Ver_Cp_Next_Cod")

            DALConn.defaultDB.AddInParameter(cmd, "Serie", DbType.String, Serie)

            Dim cod As Object = If(trans Is Nothing, DALConn.defaultDB.ExecuteScalar(cmd), DALConn.defaultDB.ExecuteScalar(cmd, trans))

            ' A procedure that returns no rows gives 0 rather than throwing.
            Return If(cod IsNot Nothing, CInt(cod), 0)
        End Using

    End Function

    ''' <summary>
    ''' Example: with Relacao 200, a package measuring 0.5 × 0.4 × 0.3 gets PesoV 12. With Peso 10,
    ''' that package is priced on 12. A second package with Peso 5 and PesoV 2 is priced on 5. The
    ''' sums are pesoTotal 15 and pesoVTotal 14, so Total_Kgs becomes 15. That is the larger of the
    ''' two totals, not the 17 you would get by adding the per-package maxima.
    ''' </summary>
    Private Sub Calcular_Precos(umaCarta_Porte As clsCartas_Porte)
        Dim umServico As New dalServicos()
        ' Resetting to 0 first means the += below sets the total rather than adding to a value
        ' from an earlier call.
        umaCarta_Porte.Total_Kgs = 0
        Dim pesoTotal As Double = 0
        Dim pesoVTotal As Double = 0

        For Each umPacote As clsCP_Pacotes In umaCarta_Porte.Pacotes
            umPacote.PesoV = umPacote.Altura * umPacote.Largura * umPacote.Comprimento * umaCarta_Porte.Relacao
            pesoTotal += Convert.ToDouble(umPacote.Peso)
            pesoVTotal += Convert.ToDouble(umPacote.PesoV)
            ' IIf picks the larger of real and volumetric weight as the weight to price. IIf
            ' evaluates both branches, which is harmless here because both are plain property
            ' reads.
            umPacote.Preco = umServico.Ver_Preco(umaCarta_Porte.Cliente, umaCarta_Porte.Servico, umaCarta_Porte.PaisDestinatario, umaCarta_Porte.Tipo_Pacote, CDec(IIf(umPacote.Peso < umPacote.PesoV, umPacote.PesoV, umPacote.Peso)), CStr(umaCarta_Porte.Tipo))
        Next

        With umaCarta_Porte
            .Total_Kgs += IIf(pesoTotal < pesoVTotal, pesoVTotal, pesoTotal)
        End With

        ' The shipment total is its own lookup on the aggregated Total_Kgs. It is not the sum of
        ' the package prices set in the loop.
        umaCarta_Porte.Total = umServico.Ver_Preco(umaCarta_Porte.Cliente, umaCarta_Porte.Servico, umaCarta_Porte.PaisDestinatario, umaCarta_Porte.Tipo_Pacote, umaCarta_Porte.Total_Kgs, CStr(umaCarta_Porte.Tipo))

        ' The limit is checked only after the prices and weights have been written onto the
        ' object, so a caller that catches this exception still holds the updated values.
        If umaCarta_Porte.Total_Kgs > 9999999D Then
            Throw New Exception("Excedeu o peso permitido pelo sistema. Confira o valor do peso inserido ou as medidas do pacote.")
        End If
    End Sub

End Class
