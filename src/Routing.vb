Imports System.Data.SqlClient

''' <summary>
''' Data-access class for routing and tracking imports and for update queries. Each database call
''' opens its own connection from StringCnn and runs one stored procedure. Result tables are passed
''' to getLista, inherited from dalBase.
''' </summary>
Public Class Routing
    Inherits dalBase
    Private Shared MinhaInstancia As Routing

    ''' <summary>
    ''' Creates the shared instance on the first call and returns that same object on every later
    ''' call.
    ''' </summary>
    Public Shared Function GetInstance() As Routing
        If MinhaInstancia Is Nothing Then MinhaInstancia = New Routing
        Return MinhaInstancia
    End Function
    ''' <summary>
    ''' Sends tracking events through InserirObjectTrackingTable as a table-valued parameter. A
    ''' DataTable is matched to the database table type by column position, so the order and types
    ''' of these Columns.Add calls must follow the type that the procedure declares.
    ''' </summary>
    Public Sub Inserir(Lista As List(Of Classes.TransportaObjectTracking))
        Dim Tabela As New DataTable("Linhas")
        Tabela.Columns.Add("Id", Type.GetType("System.Int32"))
        Tabela.Columns.Add("ObjectIdentifier", Type.GetType("System.String"))
        Tabela.Columns.Add("BookingNumber", Type.GetType("System.String"))
        Tabela.Columns.Add("Observations", Type.GetType("System.String"))
        Tabela.Columns.Add("EventOn", Type.GetType("System.DateTime"))
        Tabela.Columns.Add("ScanCode", Type.GetType("System.String"))
        Tabela.Columns.Add("PODLink", Type.GetType("System.String"))
        Tabela.Columns.Add("DNLink", Type.GetType("System.String"))
        Tabela.Columns.Add("RowVersion", Type.GetType("System.String"))
        Tabela.Columns.Add("IsDeleted", Type.GetType("System.Boolean"))

        ' i numbers the rows in the current batch and goes back to 0 after each successful send,
        ' so Id is a position within a batch, not a value unique across the whole list.
        Dim i As Integer = 0
        Lista.ForEach(Sub(Estado)
                          ' An item is added only if its ObjectIdentifier does not start with
                          ' "702", is shorter than 16 characters, and its BookingNumber differs
                          ' from the one fixed value. For example "70212" and any 16-character
                          ' identifier are skipped, while "ABC123" is kept.
                          If (Not (Estado.ObjectIdentifier.StartsWith("702") OrElse Estado.ObjectIdentifier.Length >= 16)) And Estado.BookingNumber <> "5600073388000011961" Then
                              ' The regex removes every character that is not an ASCII letter,
                              ' digit or space, so "AB-12/3 x" is stored as "AB123 x".
                              Dim Linha As DataRow = Tabela.Rows.Add(i, System.Text.RegularExpressions.Regex.Replace(Estado.ObjectIdentifier, "[^a-zA-Z0-9 ]", ""), Estado.BookingNumber, Estado.Observations, Estado.EventOn, Estado.ScanCode, Estado.PODLink, Estado.DNLink, Estado.RowVersion, Estado.IsDeleted)
                              i += 1
                              If i > 0 Then
                                  Try
                                      ' If the send throws, the exception is dropped and both i
                                      ' and the rows are kept. Those rows then go out again with
                                      ' the next accepted item, or in the send after the loop.
                                      InserirObjectTrackingTable(Tabela)
                                      i = 0
                                      Tabela.Rows.Clear()
                                  Catch ex As Exception
                                  End Try
                              End If
                          End If
                      End Sub)
        ' Sends any rows still held after the loop, such as rows kept by a failed send. This send
        ' is not wrapped in a Try, so its exception reaches the caller. An empty or fully filtered
        ' list opens no connection.
        If Tabela.Rows.Count > 0 Then
            InserirObjectTrackingTable(Tabela)
        End If
    End Sub
    Private Sub InserirObjectTrackingTable(Dados As DataTable)
        Using CNN As New SqlConnection(StringCnn)
            CNN.Open()
            Using Trans As SqlTransaction = CNN.BeginTransaction
                Try
                    Using CMD As New SqlCommand("InserirTransportaObjectTracking", CNN, Trans)
                        CMD.CommandType = CommandType.StoredProcedure
                        ' CommandTimeout is in seconds; 2600 replaces the default of 30 for this
                        ' call only.
                        CMD.CommandTimeout = 2600
                        Dim sqlPrm As SqlParameter = CMD.Parameters.Add("@Linhas", SqlDbType.Structured)
                        sqlPrm.Value = Dados
                        CMD.ExecuteNonQuery()
                    End Using
                    ' Commit comes after ExecuteNonQuery. If the call throws, leaving the Using
                    ' disposes the uncommitted transaction, which rolls it back.
                    Trans.Commit()
                    CNN.Close()
                Catch ex As Exception
                    Throw ex
                End Try
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Loads routing rows in batches, and InserirRoutingTable writes each batch in its own
    ''' transaction. Batches already sent stay committed if a later one fails, and that exception is
    ''' not caught here.
    ''' </summary>
    Public Sub Inserir(Lista As List(Of Classes.TransportaRouting))

        Dim Tabela As New DataTable("Linhas")
        Tabela.Columns.Add("ID", Type.GetType("System.Int32"))
        Tabela.Columns.Add("Pais", Type.GetType("System.String"))
        Tabela.Columns.Add("CodigoPostal", Type.GetType("System.String"))
        Tabela.Columns.Add("Localizacao", Type.GetType("System.String"))
        Tabela.Columns.Add("Servico", Type.GetType("System.String"))
        Tabela.Columns.Add("DeliveryOfficeCode", Type.GetType("System.String"))
        Tabela.Columns.Add("RouteCode", Type.GetType("System.String"))
        Tabela.Columns.Add("PickupCutOff", Type.GetType("System.TimeSpan"))
        Tabela.Columns.Add("PickupWindowsStart", Type.GetType("System.TimeSpan"))
        Tabela.Columns.Add("PickupWindowsEnd", Type.GetType("System.TimeSpan"))
        Tabela.Columns.Add("RowVersion", Type.GetType("System.String"))
        Tabela.Columns.Add("IsDeleted", Type.GetType("System.Boolean"))

        Dim i As Integer = 0
        Lista.ForEach(Sub(rota)
                          ' Only the time of day of the three pickup values is kept for the
                          ' TimeSpan columns, so a value at 18:30 on any day becomes 18:30:00.
                          Dim Linha As DataRow = Tabela.Rows.Add(i, rota.Pais, rota.CodigoPostal, rota.Localizacao, rota.Servico, rota.DeliveryOfficeCode, rota.RouteCode, rota.PickupCutOff.TimeOfDay, rota.PickupWindowsStart.TimeOfDay, rota.PickupWindowsEnd.TimeOfDay, rota.RowVersion, rota.IsDeleted)
                          i += 1
                          ' A batch is sent once i passes 2000, so a full batch holds 2001 rows.
                          ' For example, 4500 routes go out as 2001, 2001 and 498, the last one by
                          ' the call after the loop.
                          If i > 2000 Then
                              InserirRoutingTable(Tabela)
                              i = 0
                              Tabela.Rows.Clear()
                          End If
                      End Sub)
        If Tabela.Rows.Count > 0 Then
            InserirRoutingTable(Tabela)
        End If
    End Sub
    ''' <summary>
    ''' Follows the same flow as InserirObjectTrackingTable, but for InserirTransportaRouting, with
    ''' the default timeout and without a Try block. An exception still leaves the transaction
    ''' uncommitted, and disposing it rolls it back.
    ''' </summary>
    Private Sub InserirRoutingTable(Dados As DataTable)
        Using CNN As New SqlConnection(StringCnn)
            CNN.Open()
            Using Trans As SqlTransaction = CNN.BeginTransaction
                Using CMD As New SqlCommand("InserirTransportaRouting", CNN, Trans)
                    CMD.CommandType = CommandType.StoredProcedure
                    Dim sqlPrm As SqlParameter = CMD.Parameters.Add("@Linhas", SqlDbType.Structured)
                    sqlPrm.Value = Dados
                    CMD.ExecuteNonQuery()
                End Using
                Trans.Commit()
                CNN.Close()
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Reads the rows that getListaAtualizacaoRouting returns for the given date. The connection is
    ''' closed before conversion, and the result is whatever getLista builds from the filled table.
    ''' </summary>
    Public Function ListaAtualizacaoRouting(Data As Date) As List(Of Classes.TransportaRouting)
        Dim ClassLista As List(Of Classes.TransportaRouting) = Nothing
        Using Tabela As New DataTable
            Using CNN As New SqlConnection(StringCnn)
                CNN.Open()
                Using DA As New SqlDataAdapter("getListaAtualizacaoRouting", CNN)
                    DA.SelectCommand.CommandType = CommandType.StoredProcedure

                    ' AddWithValue infers the SQL type from the Date, so @Data carries the date
                    ' together with any time part.
                    DA.SelectCommand.Parameters.AddWithValue("@Data", Data)

                    DA.Fill(Tabela)
                    CNN.Close()
                End Using
            End Using
            If Not Tabela Is Nothing Then
                ClassLista = getLista(Of Classes.TransportaRouting)(Tabela, "")
            End If
        End Using
        Return ClassLista
    End Function
    ''' <summary>
    ''' Same read pattern as ListaAtualizacaoRouting, using the agencies procedure and type.
    ''' </summary>
    Public Function ListaAtualizacaoEnvialiaAgencias(Data As Date) As List(Of Classes.EnvialiaAgencia)
        Dim ClassLista As List(Of Classes.EnvialiaAgencia) = Nothing
        Using Tabela As New DataTable
            Using CNN As New SqlConnection(StringCnn)
                CNN.Open()
                Using DA As New SqlDataAdapter("getListaAtualizacaoEnvialiaAgencias", CNN)
                    DA.SelectCommand.CommandType = CommandType.StoredProcedure

                    DA.SelectCommand.Parameters.AddWithValue("@Data", Data)

                    DA.Fill(Tabela)
                    CNN.Close()
                End Using
            End Using
            If Not Tabela Is Nothing Then
                ClassLista = getLista(Of Classes.EnvialiaAgencia)(Tabela, "")
            End If
        End Using
        Return ClassLista
    End Function
    ''' <summary>
    ''' Same read pattern as ListaAtualizacaoRouting, using the postal-code-to-agency procedure and
    ''' type.
    ''' </summary>
    Public Function ListaAtualizacaoEnvialiaCodigosPostaisAgencias(Data As Date) As List(Of Classes.EnvialiaCodigoPostalAgencia)
        Dim ClassLista As List(Of Classes.EnvialiaCodigoPostalAgencia) = Nothing
        Using Tabela As New DataTable
            Using CNN As New SqlConnection(StringCnn)
                CNN.Open()
                Using DA As New SqlDataAdapter("getListaAtualizacaoEnvialiaCodigosPostaisAgencias", CNN)
                    DA.SelectCommand.CommandType = CommandType.StoredProcedure

                    DA.SelectCommand.Parameters.AddWithValue("@Data", Data)

                    DA.Fill(Tabela)
                    CNN.Close()
                End Using
            End Using
            If Not Tabela Is Nothing Then
                ClassLista = getLista(Of Classes.EnvialiaCodigoPostalAgencia)(Tabela, "")
            End If
        End Using
        Return ClassLista
    End Function
    ''' <summary>
    ''' Reads every row of getGoExpressPODs without parameters and returns them as converted by
    ''' getLista.
    ''' </summary>
    Public Function getPODs() As List(Of Classes.GoExpressPOD)
        Using Tabela As New DataTable
            Using CNN As New SqlConnection(StringCnn)
                CNN.Open()
                Using DA As New SqlDataAdapter("getGoExpressPODs", CNN)
                    DA.SelectCommand.CommandType = CommandType.StoredProcedure
                    DA.Fill(Tabela)
                    CNN.Close()
                End Using
            End Using
            Return getLista(Of Classes.GoExpressPOD)(Tabela, "")
        End Using
    End Function
    ''' <summary>
    ''' Deletes the given POD IDs with a single procedure call inside a transaction, so the
    ''' deletions are committed together.
    ''' </summary>
    Public Sub deletePods(IDs As List(Of Guid))
        Using Tabela As New DataTable
            Using CNN As New SqlConnection(StringCnn)
                CNN.Open()
                Using Trans = CNN.BeginTransaction
                    Using CMD As New SqlCommand("deleteGoExpressPODs", CNN, Trans)
                        CMD.CommandType = CommandType.StoredProcedure
                        ' The IDs are packed into one XML string. Two Guids give
                        ' "<PODS><ID>g1</ID><ID>g2</ID></PODS>", each in the default hyphenated
                        ' Guid form. An empty list gives a single empty ID element.
                        CMD.Parameters.AddWithValue("@PODs", "<PODS><ID>" + String.Join("</ID><ID>", IDs.ToArray) + "</ID></PODS>")
                        CMD.ExecuteNonQuery()
                    End Using
                    Trans.Commit()
                    CNN.Close()
                End Using
            End Using
        End Using
    End Sub
End Class
