' Reads and writes fuel rates through SQL Server stored procedures, with one shared instance
' served by GetInstance. Each call opens its own connection from DALConn.StringCnn and runs one
' procedure. Reads fill a DataTable or DataSet, which DALConn.getLista maps into typed objects
' once the connection is closed. Writes remove or insert the rates of one date, and Inserir sends
' the whole rate list as one serialized parameter. The two methods returning
' TaxasCombustivelGasoleoReferencia read several result sets from one call and combine the rates,
' a reference diesel value and, for the latest set, its date.
Imports Transportes.Global
Imports Transportes.Global.Common.TextFormat

Public Class TaxasCombustivel

    Private Shared MinhaInstancia As TaxasCombustivel

    ''' <summary>
    ''' Creates the shared instance on the first call and returns the same object afterwards; it
    ''' keeps no per-call data, because every method opens and disposes its own connection.
    ''' </summary>
    Public Shared Function GetInstance() As DAL.TaxasCombustivel
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New TaxasCombustivel
        End If
        Return MinhaInstancia
    End Function

    Public Function Lista() As List(Of Classes.TaxaCombustivel)

        Using DT As New DataTable
            Using Cn As New Data.SqlClient.SqlConnection(DALConn.StringCnn)
                Cn.Open()
                Using Sq As New System.Data.SqlClient.SqlDataAdapter("getTaxasCombustivel", Cn)
                    Sq.SelectCommand.CommandType = CommandType.StoredProcedure
                    Sq.Fill(DT)
                    ' Cn.Close runs before the adapter and connection are disposed, so getLista
                    ' maps a table that is already filled and disconnected.
                    Cn.Close()
                End Using
            End Using
            Return DALConn.getLista(Of Classes.TaxaCombustivel)(DT, "")
        End Using

    End Function

    Public Function getUltimasTaxasCombustivelData() As List(Of Classes.TaxaCombustivel)

        Using DT As New DataTable
            Using Cn As New Data.SqlClient.SqlConnection(DALConn.StringCnn)
                Cn.Open()
                Using Sq As New System.Data.SqlClient.SqlDataAdapter("getUltimasTaxasCombustivelData", Cn)
                    Sq.SelectCommand.CommandType = CommandType.StoredProcedure
                    Sq.Fill(DT)
                    Cn.Close()
                End Using
            End Using
            Return DALConn.getLista(Of Classes.TaxaCombustivel)(DT, "")
        End Using

    End Function

    Public Function getTaxasCombustivelData(Data As Date) As List(Of Classes.TaxaCombustivel)

        Using DT As New DataTable
            Using Cn As New Data.SqlClient.SqlConnection(DALConn.StringCnn)
                Cn.Open()
                Using Sq As New System.Data.SqlClient.SqlDataAdapter("getTaxasCombustivelData", Cn)
                    Sq.SelectCommand.CommandType = CommandType.StoredProcedure
                    Sq.SelectCommand.Parameters.AddWithValue("@Data", Data)
                    Sq.Fill(DT)
                    Cn.Close()
                End Using
            End Using
            Return DALConn.getLista(Of Classes.TaxaCombustivel)(DT, "")
        End Using

    End Function

    ''' <summary>
    ''' Maps rows to TaxaCombustivelData rather than TaxaCombustivel, from a procedure that takes no
    ''' filter.
    ''' </summary>
    Public Function getTaxasCombustivelDatas() As List(Of Classes.TaxaCombustivelData)

        Using DT As New DataTable
            Using Cn As New Data.SqlClient.SqlConnection(DALConn.StringCnn)
                Cn.Open()
                Using Sq As New System.Data.SqlClient.SqlDataAdapter("getTaxasCombustivelDatas", Cn)
                    Sq.SelectCommand.CommandType = CommandType.StoredProcedure
                    Sq.Fill(DT)
                    Cn.Close()
                End Using
            End Using
            Return DALConn.getLista(Of Classes.TaxaCombustivelData)(DT, "")
        End Using

    End Function

    Public Sub Eliminar(Data As Date, Operador As String)

        Using Cn As New Data.SqlClient.SqlConnection(DALConn.StringCnn)
            Cn.Open()
            Using Sq As New System.Data.SqlClient.SqlCommand("EliminarTaxasData", Cn)
                Sq.CommandType = CommandType.StoredProcedure
                Sq.Parameters.AddWithValue("@Data", Data)
                Sq.Parameters.AddWithValue("@Operador", Operador)
                Sq.ExecuteNonQuery()

                Cn.Close()
            End Using


        End Using

    End Sub

    ''' <summary>
    ''' Taxas travels as one text value built by TextFormatHelper.SerializeObject, so the procedure
    ''' receives the date, the whole list, the operator and the reference diesel value in a single
    ''' call. A property added to TaxaCombustivel changes that text, and the procedure has to read
    ''' it.
    ''' </summary>
    Public Sub Inserir(Data As Date, Taxas As List(Of Classes.TaxaCombustivel), Operador As String, ValorGasoleoReferencia As Decimal)
        Using Cn As New Data.SqlClient.SqlConnection(DALConn.StringCnn)
            Cn.Open()
            Using Sq As New System.Data.SqlClient.SqlCommand("InserirTaxasCombustivel", Cn)
                Sq.CommandType = CommandType.StoredProcedure
                Sq.Parameters.AddWithValue("@Data", Data)
                Sq.Parameters.AddWithValue("@Taxas", TextFormatHelper.SerializeObject(Taxas))
                Sq.Parameters.AddWithValue("@Operador", Operador)
                Sq.Parameters.AddWithValue("@ValorGasoleoReferencia", ValorGasoleoReferencia)
                Sq.ExecuteNonQuery()

                Cn.Close()
            End Using
        End Using
    End Sub

    Public Function getTaxasCombustiveleReferenciaGasoleoData(ByVal Data As Date) As Classes.TaxasCombustivelGasoleoReferencia

        Dim Result As New Classes.TaxasCombustivelGasoleoReferencia

        ' A DataSet is filled instead of a DataTable because the procedure returns more than one
        ' result set: table 0 holds the rates and table 1 the reference diesel value.
        Using DS As New DataSet
            Using Cn As New Data.SqlClient.SqlConnection(DALConn.StringCnn)
                Cn.Open()
                Using Sq As New System.Data.SqlClient.SqlDataAdapter("getTaxasCombustiveleReferenciaGasoleoData", Cn)
                    Sq.SelectCommand.CommandType = CommandType.StoredProcedure
                    Sq.SelectCommand.Parameters.AddWithValue("@Data", Data)
                    Sq.Fill(DS)
                    Cn.Close()
                End Using
            End Using

            ' Data repeats the argument; it is not a value read back from the database.
            Result.Data = Data
            Result.Taxas = DALConn.getLista(Of Classes.TaxaCombustivel)(DS.Tables(0), "")
            If DS.Tables(1) IsNot Nothing Then
                If DS.Tables(1).Rows.Count > 0 Then
                    ' Only the first column of the first row is read. It is converted to text and
                    ' parsed with the current culture, so under a culture with a comma decimal
                    ' separator "1,549" gives 1.549, and text that fails to parse sets
                    ' ValorGasoleoReferencia to 0.
                    Dim str As String = DS.Tables(1).Rows(0).Item(0)
                    Decimal.TryParse(str, Result.ValorGasoleoReferencia)
                End If
            End If
        End Using

        Return Result

    End Function

    Public Function getUltimasTaxasCombustiveleReferenciaGasoleoData() As Classes.TaxasCombustivelGasoleoReferencia

        Dim Result As New Classes.TaxasCombustivelGasoleoReferencia

        Using DS As New DataSet
            Using Cn As New Data.SqlClient.SqlConnection(DALConn.StringCnn)
                Cn.Open()
                Using Sq As New System.Data.SqlClient.SqlDataAdapter("getUltimasTaxasCombustiveleReferenciaGasoleoData", Cn)
                    Sq.SelectCommand.CommandType = CommandType.StoredProcedure
                    Sq.Fill(DS)
                    Cn.Close()
                End Using
            End Using

            Result.Taxas = DALConn.getLista(Of Classes.TaxaCombustivel)(DS.Tables(0), "")
            If DS.Tables(1) IsNot Nothing Then
                If DS.Tables(1).Rows.Count > 0 Then
                    Dim str As String = DS.Tables(1).Rows(0).Item(0)
                    Decimal.TryParse(str, Result.ValorGasoleoReferencia)
                End If
            End If
            ' The third result set carries the date of the latest rates. If it has no rows,
            ' Result.Data keeps its default. If the text fails Date.TryParse, it is set to
            ' Date.MinValue. Both cases end as Date.MinValue.
            If DS.Tables(2) IsNot Nothing Then
                If DS.Tables(2).Rows.Count > 0 Then
                    Dim str As String = DS.Tables(2).Rows(0).Item(0)
                    Date.TryParse(str, Result.Data)
                End If
            End If
        End Using

        Return Result

    End Function

End Class
