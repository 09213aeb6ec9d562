' Loads records from SQL Server through stored procedures. Both Ficha functions find a record and
' fill a DataSet that they pass to CarregarFicha to build the clsCartas_Porte. FichaNumero
' searches by a text number, and Ficha searches by an integer number plus series. The two shared
' Carregar subs then add optional COD and DAC detail to an object that already exists. They look
' it up by its Carta_Porte and Serie, so those two properties must be set before either sub is
' called. The Ficha functions use ADO.NET directly with DALConn.StringCnn, while the Carregar subs
' go through DALConn.defaultDB.
Imports System.Data.SqlClient
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Classes

Partial Public Class dalCartas_Porte
    Inherits DAL.dalBase

    ''' <summary>
    ''' Looks up by the text key and passes every result set the procedure returned to
    ''' CarregarFicha, which decides the result.
    ''' </summary>
    Public Function FichaNumero(ByVal CartaPorte As String) As Classes.clsCartas_Porte
        Using ds As DataSet = New DataSet
            Using scn As SqlConnection = New SqlConnection(DAL.DALConn.StringCnn)
                ' The connection is opened before Fill, so the adapter leaves it open. The outer
                ' Using closes it only after CarregarFicha returns.
                scn.Open()
                Using da As SqlDataAdapter = New SqlDataAdapter("verCartaPorteNumero", scn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@CartaPorte", CartaPorte)
                    da.Fill(ds)
                End Using
                Return CarregarFicha(ds)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Works the same way as FichaNumero, but uses the integer number and series pair as two
    ''' separate procedure parameters.
    ''' </summary>
    Public Function Ficha(ByVal Carta_Porte As Integer, ByVal Serie As String) As Classes.clsCartas_Porte
        Using ds As DataSet = New DataSet
            Using scn As SqlConnection = New SqlConnection(DAL.DALConn.StringCnn)
                scn.Open()
                Using da As SqlDataAdapter = New SqlDataAdapter("ver_Carta_Porte", scn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Carta_Porte", Carta_Porte)
                    da.SelectCommand.Parameters.AddWithValue("@Serie", Serie)
                    da.Fill(ds)
                End Using
                Return CarregarFicha(ds)
            End Using
        End Using
    End Function
    ''' <summary>
    ''' Reads only the first row, and any extra rows are ignored. If there is no row, Cods is left
    ''' unchanged rather than cleared, so a reused object can keep COD data from an earlier record.
    ''' </summary>
    Public Shared Sub Carregar_CODs(umaCarta_Porte As Classes.clsCartas_Porte)
        Using objCmd As DbCommand = DALConn.defaultDB.GetStoredProcCommand("ver_Carta_Porte_COD")
            DALConn.defaultDB.AddInParameter(objCmd, "Carta_Porte", DbType.Int32, umaCarta_Porte.Carta_Porte)
            DALConn.defaultDB.AddInParameter(objCmd, "Serie", DbType.String, umaCarta_Porte.Serie)
            Using dr As IDataReader = DALConn.defaultDB.ExecuteReader(objCmd)
                If Not dr Is Nothing Then
                    If dr.Read() Then
                        ' A new instance replaces any earlier Cods, so no field from an earlier
                        ' load survives once a row is found.
                        umaCarta_Porte.Cods = New Classes.clsCarta_Porte_CODs
                        ' Each column is turned into Nothing when it is NULL. If the target
                        ' property is a value type, Nothing becomes that type's default. For
                        ' example, a NULL Integer reads back as 0, the same as a stored zero.
                        umaCarta_Porte.Cods.Carta_Porte = If(dr("Carta_Porte") Is DBNull.Value, Nothing, dr("Carta_Porte"))
                        umaCarta_Porte.Cods.Serie = If(dr("Serie") Is DBNull.Value, Nothing, dr("Serie"))
                        umaCarta_Porte.Cods.Data_Entrada = If(dr("Data_Entrada") Is DBNull.Value, Nothing, dr("Data_Entrada"))
                        umaCarta_Porte.Cods.Meio_Pagamento_Entrada = If(dr("Meio_Pagamento_Entrada") Is DBNull.Value, Nothing, dr("Meio_Pagamento_Entrada"))
                        umaCarta_Porte.Cods.Meio_Pagamento_Saida = If(dr("Meio_Pagamento_Saida") Is DBNull.Value, Nothing, dr("Meio_Pagamento_Saida"))
                        umaCarta_Porte.Cods.Caso = If(dr("Caso") Is DBNull.Value, Nothing, dr("Caso"))
                        umaCarta_Porte.Cods.Observacoes = If(dr("Observacoes") Is DBNull.Value, Nothing, dr("Observacoes"))
                        umaCarta_Porte.Cods.Documento_Assinado = If(dr("Documento_Assinado") Is DBNull.Value, Nothing, dr("Documento_Assinado"))
                        umaCarta_Porte.Cods.Data_Entrega_Cliente = If(dr("Data_Entrega_Cliente") Is DBNull.Value, Nothing, dr("Data_Entrega_Cliente"))
                        umaCarta_Porte.Cods.Assinatura = If(dr("Assinatura") Is DBNull.Value, Nothing, dr("Assinatura"))
                        umaCarta_Porte.Cods.ID_Envio = If(dr("ID_Envio") Is DBNull.Value, Nothing, dr("ID_Envio"))
                    End If
                End If
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Follows the same pattern as Carregar_CODs, with the same first-row-only and no-row
    ''' behaviour. The DAC row has no payment-method columns.
    ''' </summary>
    Public Shared Sub Carregar_DACs(umaCarta_Porte As Classes.clsCartas_Porte)
        Using objCmd As DbCommand = DALConn.defaultDB.GetStoredProcCommand("ver_Carta_Porte_DAC")
            DALConn.defaultDB.AddInParameter(objCmd, "Carta_Porte", DbType.Int32, umaCarta_Porte.Carta_Porte)
            DALConn.defaultDB.AddInParameter(objCmd, "Serie", DbType.String, umaCarta_Porte.Serie)
            Using dr As IDataReader = DALConn.defaultDB.ExecuteReader(objCmd)
                If Not dr Is Nothing Then
                    If dr.Read() Then
                        ' Replaces any earlier Dacs object, so only this row's values remain on
                        ' it.
                        umaCarta_Porte.Dacs = New Classes.clsCarta_Porte_DACs
                        umaCarta_Porte.Dacs.Carta_Porte = If(dr("Carta_Porte") Is DBNull.Value, Nothing, dr("Carta_Porte"))
                        umaCarta_Porte.Dacs.Serie = If(dr("Serie") Is DBNull.Value, Nothing, dr("Serie"))
                        umaCarta_Porte.Dacs.Data_Entrada = If(dr("Data_Entrada") Is DBNull.Value, Nothing, dr("Data_Entrada"))
                        umaCarta_Porte.Dacs.Caso = If(dr("Caso") Is DBNull.Value, Nothing, dr("Caso"))
                        umaCarta_Porte.Dacs.Observacoes = If(dr("Observacoes") Is DBNull.Value, Nothing, dr("Observacoes"))
                        umaCarta_Porte.Dacs.Documento_Assinado = If(dr("Documento_Assinado") Is DBNull.Value, Nothing, dr("Documento_Assinado"))
                        umaCarta_Porte.Dacs.Data_Entrega_Cliente = If(dr("Data_Entrega_Cliente") Is DBNull.Value, Nothing, dr("Data_Entrega_Cliente"))
                        umaCarta_Porte.Dacs.Assinatura = If(dr("Assinatura") Is DBNull.Value, Nothing, dr("Assinatura"))
                        umaCarta_Porte.Dacs.ID_Envio = If(dr("ID_Envio") Is DBNull.Value, Nothing, dr("ID_Envio"))
                    End If
                End If
            End Using
        End Using
    End Sub

End Class
