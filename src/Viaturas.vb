' Vehicle data access: saving, deleting and reading vehicles, and recording and listing refuelling
' and usage entries, each through a named SQL Server stored procedure. GetInstance serves one
' shared instance. Every method opens and disposes its own connection, so calls share nothing
' beyond the connection string in DALConn. Reads fill a DataTable and pass it to DALConn.getLista
' or getFicha for mapping. Writes bind each property as its own parameter, except Gravar, which
' sends the whole vehicle as one serialized value. The two batch writers wrap all rows in one
' transaction, so a batch is stored whole or not at all.
Imports Transportes.Global
Imports Transportes.Global.Common.TextFormat

Public Class Viaturas
    Inherits dalBase

    Private Shared MinhaInstancia As Viaturas

    ''' <summary>
    ''' Created on first use and reused afterwards; the instance holds no per-call data.
    ''' </summary>
    Public Shared Function GetInstance() As DAL.Viaturas
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New Viaturas
        End If
        Return MinhaInstancia
    End Function

    Public Sub Gravar(ByRef registo As Classes.Viatura)
        Using Cn As New Data.SqlClient.SqlConnection(DALConn.StringCnn)
            Cn.Open()
            Using sql As New Data.SqlClient.SqlCommand("GravarViatura", Cn)
                sql.CommandType = CommandType.StoredProcedure
                sql.Parameters.AddWithValue("@umaViatura", TextFormatHelper.SerializeObject(registo))
                sql.ExecuteNonQuery()
                Cn.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Identifies the vehicle by Matricula alone; no other key is sent.
    ''' </summary>
    Public Sub Eliminar(Matricula As String)
        Using Cn As New Data.SqlClient.SqlConnection(DALConn.StringCnn)
            Cn.Open()
            Using sql As New Data.SqlClient.SqlCommand("EliminarViatura", Cn)
                sql.CommandType = CommandType.StoredProcedure
                sql.Parameters.AddWithValue("@Matricula", Matricula)
                sql.ExecuteNonQuery()
                Cn.Close()
            End Using
        End Using
    End Sub

    Public Function Lista(Filial As String) As List(Of Classes.Viatura)

        Using DT As New DataTable
            Using Cn As New Data.SqlClient.SqlConnection(DALConn.StringCnn)
                Cn.Open()
                Using Sq As New System.Data.SqlClient.SqlDataAdapter("getViaturasFilial", Cn)
                    Sq.SelectCommand.CommandType = CommandType.StoredProcedure
                    Sq.SelectCommand.Parameters.AddWithValue("@Filial", DALConn.NullValueDB(Filial))
                    Sq.Fill(DT)
                    Cn.Close()
                End Using
            End Using
            Return DALConn.getLista(Of Classes.Viatura)(DT, "")
        End Using

    End Function

    Public Function Lista(Optional ByVal SoOperacionais As Boolean = True) As List(Of Classes.Viatura)

        Using DT As New DataTable
            Using Cn As New Data.SqlClient.SqlConnection(DALConn.StringCnn)
                Cn.Open()
                Using Sq As New System.Data.SqlClient.SqlDataAdapter("getViaturas", Cn)
                    Sq.SelectCommand.CommandType = CommandType.StoredProcedure
                    Sq.SelectCommand.Parameters.AddWithValue("@SoOperacionais", SoOperacionais)
                    Sq.Fill(DT)
                    Cn.Close()
                End Using
            End Using
            Return DALConn.getLista(Of Classes.Viatura)(DT, "")
        End Using

    End Function

    ''' <summary>
    ''' Uses getFicha instead of getLista, so the rows for the given Matricula map to one Viatura.
    ''' </summary>
    Public Function Ficha(Matricula As String) As Classes.Viatura

        Using DT As New DataTable
            Using Cn As New Data.SqlClient.SqlConnection(DALConn.StringCnn)
                Cn.Open()
                Using Sq As New System.Data.SqlClient.SqlDataAdapter("getViatura", Cn)
                    Sq.SelectCommand.CommandType = CommandType.StoredProcedure
                    Sq.SelectCommand.Parameters.AddWithValue("@Matricula", Matricula)
                    Sq.Fill(DT)
                    Cn.Close()
                End Using
            End Using
            Return DALConn.getFicha(Of Classes.Viatura)(DT, "")
        End Using

    End Function

    ''' <summary>
    ''' Runs outside any transaction and commits by itself. RegistarAbastecimentos uses the same
    ''' procedure and parameter list for batches, so the two must change together.
    ''' </summary>
    Public Sub RegistarAbastecimento(registo As Classes.Abastecimento)
        Using Cn As New Data.SqlClient.SqlConnection(DALConn.StringCnn)
            Cn.Open()
            Using sql As New Data.SqlClient.SqlCommand("RegistarAbastecimento", Cn)
                sql.CommandType = CommandType.StoredProcedure
                sql.Parameters.AddWithValue("@Viatura", registo.Viatura)
                sql.Parameters.AddWithValue("@Operador", registo.Operador)
                sql.Parameters.AddWithValue("@Data", registo.Data)
                sql.Parameters.AddWithValue("@KMs", registo.KMs)
                sql.Parameters.AddWithValue("@Valor", registo.Valor)
                sql.Parameters.AddWithValue("@Litros", registo.Litros)
                sql.Parameters.AddWithValue("@ValorAdBlue", registo.ValorAdBlue)
                sql.Parameters.AddWithValue("@LitrosAdBlue", registo.LitrosAdBlue)
                sql.Parameters.AddWithValue("@Posto", registo.Posto)
                sql.ExecuteNonQuery()
                Cn.Close()
            End Using
        End Using
    End Sub

    Public Sub RegistarAbastecimentos(lista As List(Of Classes.Abastecimento))
        Using Cn As New Data.SqlClient.SqlConnection(DALConn.StringCnn)
            Cn.Open()
            ' All rows share one connection and one transaction. If any ExecuteNonQuery throws,
            ' the exception leaves ForEach before Commit, and disposing tr rolls back the rows
            ' already sent: a batch of three whose second row fails stores none. An empty list
            ' commits an empty transaction, and a Nothing list throws before any command runs.
            Using tr As Data.SqlClient.SqlTransaction = Cn.BeginTransaction()
                lista.ForEach(Sub(registo)
                                  ' Passing tr is required: SqlClient rejects a command on a
                                  ' connection that has a pending local transaction unless the
                                  ' command is enlisted in that transaction.
                                  Using sql As New Data.SqlClient.SqlCommand("RegistarAbastecimento", Cn, tr)
                                      sql.CommandType = CommandType.StoredProcedure
                                      sql.Parameters.AddWithValue("@Viatura", registo.Viatura)
                                      sql.Parameters.AddWithValue("@Operador", registo.Operador)
                                      sql.Parameters.AddWithValue("@Data", registo.Data)
                                      sql.Parameters.AddWithValue("@KMs", registo.KMs)
                                      sql.Parameters.AddWithValue("@Valor", registo.Valor)
                                      sql.Parameters.AddWithValue("@Litros", registo.Litros)
                                      sql.Parameters.AddWithValue("@ValorAdBlue", registo.ValorAdBlue)
                                      sql.Parameters.AddWithValue("@LitrosAdBlue", registo.LitrosAdBlue)
                                      sql.Parameters.AddWithValue("@Posto", registo.Posto)
                                      sql.ExecuteNonQuery()
                                  End Using
                              End Sub)

                tr.Commit()
                Cn.Close()
            End Using

        End Using
    End Sub

    ''' <summary>
    ''' Returns the refuelling stations from getPostosAbastecimento, with no filter.
    ''' </summary>
    Public Function ListaPostosAbastecimento() As List(Of Classes.PostoAbastecimento)
        Using DT As New DataTable
            Using Cn As New Data.SqlClient.SqlConnection(DALConn.StringCnn)
                Cn.Open()
                Using sq As New System.Data.SqlClient.SqlDataAdapter("getPostosAbastecimento", Cn)
                    sq.SelectCommand.CommandType = CommandType.StoredProcedure
                    sq.Fill(DT)
                    Cn.Close()
                End Using
            End Using
            Return DALConn.getLista(Of Classes.PostoAbastecimento)(DT, "")
        End Using
    End Function

    Public Sub RegistarUsoViaturas(lista As List(Of Classes.RegistoUsoViatura))
        Using Cn As New Data.SqlClient.SqlConnection(DALConn.StringCnn)
            Cn.Open()
            ' Works like the batch in RegistarAbastecimentos, all or nothing, but each row also
            ' carries @Inicio alongside the vehicle, operator, date and kilometres.
            Using tr As Data.SqlClient.SqlTransaction = Cn.BeginTransaction()

                lista.ForEach(Sub(registo)
                                  Using sql As New Data.SqlClient.SqlCommand("RegistarUsoViaturas", Cn, tr)
                                      sql.CommandType = CommandType.StoredProcedure
                                      sql.Parameters.AddWithValue("@Viatura", registo.Viatura)
                                      sql.Parameters.AddWithValue("@Operador", registo.Operador)
                                      sql.Parameters.AddWithValue("@Data", registo.Data)
                                      sql.Parameters.AddWithValue("@KMs", registo.KMs)
                                      sql.Parameters.AddWithValue("@Inicio", registo.Inicio)
                                      sql.ExecuteNonQuery()
                                  End Using
                              End Sub)

                tr.Commit()
                Cn.Close()

            End Using
        End Using
    End Sub

    Public Function ListaAbastecimentosViatura(ByVal Viatura As String, ByVal DataIncial As Date, ByVal DataFinal As Date) As List(Of Classes.Abastecimento)

        Using DT As New DataTable
            Using Cn As New Data.SqlClient.SqlConnection(DALConn.StringCnn)
                Cn.Open()
                Using Sq As New System.Data.SqlClient.SqlDataAdapter("getViaturaAbastecimentos", Cn)
                    Sq.SelectCommand.CommandType = CommandType.StoredProcedure
                    Sq.SelectCommand.Parameters.AddWithValue("@Viatura", Viatura)
                    Sq.SelectCommand.Parameters.AddWithValue("@DataInicial", DataIncial)
                    Sq.SelectCommand.Parameters.AddWithValue("@DataFinal", DataFinal)
                    Sq.Fill(DT)
                    Cn.Close()
                End Using
            End Using
            Return DALConn.getLista(Of Classes.Abastecimento)(DT, "")
        End Using
    End Function

    Public Function ListaAbastecimentosViaturasEstafeta(ByVal Estafeta As String, ByVal DataIncial As Date, ByVal DataFinal As Date) As List(Of Classes.Abastecimento)
        Using DT As New DataTable
            Using Cn As New Data.SqlClient.SqlConnection(DALConn.StringCnn)
                Cn.Open()
                Using Sq As New System.Data.SqlClient.SqlDataAdapter("getViaturasAbastecimentosEstafeta", Cn)
                    Sq.SelectCommand.CommandType = CommandType.StoredProcedure
                    Sq.SelectCommand.Parameters.AddWithValue("@Estafeta", Estafeta)
                    Sq.SelectCommand.Parameters.AddWithValue("@DataInicial", DataIncial)
                    Sq.SelectCommand.Parameters.AddWithValue("@DataFinal", DataFinal)
                    Sq.Fill(DT)
                    Cn.Close()
                End Using
            End Using
            Return DALConn.getLista(Of Classes.Abastecimento)(DT, "")
        End Using

    End Function

    ''' <summary>
    ''' Returns the usage records of one vehicle within the date window, mapped to
    ''' RegistoUsoViatura.
    ''' </summary>
    Public Function ListaRegistarUsoViatura(ByVal Viatura As String, ByVal DataIncial As Date, ByVal DataFinal As Date) As List(Of Classes.RegistoUsoViatura)

        Using DT As New DataTable
            Using Cn As New Data.SqlClient.SqlConnection(DALConn.StringCnn)
                Cn.Open()
                Using Sq As New System.Data.SqlClient.SqlDataAdapter("getViaturaRegistosUso", Cn)
                    Sq.SelectCommand.CommandType = CommandType.StoredProcedure
                    Sq.SelectCommand.Parameters.AddWithValue("@Viatura", Viatura)
                    Sq.SelectCommand.Parameters.AddWithValue("@DataInicial", DataIncial)
                    Sq.SelectCommand.Parameters.AddWithValue("@DataFinal", DataFinal)
                    Sq.Fill(DT)
                    Cn.Close()
                End Using
            End Using
            Return DALConn.getLista(Of Classes.RegistoUsoViatura)(DT, "")
        End Using

    End Function

    Public Function ListaUsoViaturasEstafeta(ByVal Estafeta As String, ByVal DataIncial As Date, ByVal DataFinal As Date) As List(Of Classes.RegistoUsoViatura)
        Using DT As New DataTable
            Using Cn As New Data.SqlClient.SqlConnection(DALConn.StringCnn)
                Cn.Open()
                Using Sq As New System.Data.SqlClient.SqlDataAdapter("getUsoViaturasEstafeta", Cn)
                    Sq.SelectCommand.CommandType = CommandType.StoredProcedure
                    Sq.SelectCommand.Parameters.AddWithValue("@Estafeta", Estafeta)
                    Sq.SelectCommand.Parameters.AddWithValue("@DataInicial", DataIncial)
                    Sq.SelectCommand.Parameters.AddWithValue("@DataFinal", DataFinal)
                    Sq.Fill(DT)
                    Cn.Close()
                End Using
            End Using
            Return DALConn.getLista(Of Classes.RegistoUsoViatura)(DT, "")
        End Using
    End Function

    ''' <summary>
    ''' Unlike the other readers, this one skips getLista and returns only the Tipo column as
    ''' strings; disposal closes the connection, with no explicit Close call.
    ''' </summary>
    Public Function getTiposManutencao() As List(Of String)
        Dim Lista As List(Of String)
        Using DT As New DataTable
            Using Cn As New Data.SqlClient.SqlConnection(DALConn.StringCnn)
                Cn.Open()
                Using Sq As New System.Data.SqlClient.SqlDataAdapter("getTiposManutencaoViaturas", Cn)
                    Sq.SelectCommand.CommandType = CommandType.StoredProcedure
                    Sq.Fill(DT)

                End Using
            End Using

            ' DT.Rows is non-generic, so x is Object and Item is late-bound. Each Tipo value is
            ' converted to a Char array and rebuilt as a String, so a text value such as "Revisao"
            ' comes back unchanged, and an empty table gives an empty list.
            Lista = (From x In DT.Rows Select New String(CType(x.item("Tipo"), Char()))).ToList

        End Using
        Return Lista
    End Function

End Class
