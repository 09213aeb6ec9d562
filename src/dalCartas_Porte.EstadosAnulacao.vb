' Reads and changes the state of a carta de porte, cancels cartas, fetches a client's day close
' and looks up cartas by external number or text, all through stored procedures. Two access paths
' are used side by side: some methods open their own SqlConnection from StringCnn and build
' parameters with AddWithValue, while others build commands through defaultDB with AddInParameter.
' No state is kept between calls, and no call needs another to run first. Errors are not caught,
' so they reach the caller once the Using blocks have closed the command and connection.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System
Imports System.Data.OleDb
Imports System.Threading.Thread
Imports Classes
Imports TextFormat


Partial Public Class dalCartas_Porte
    Inherits dalBase

    Public Sub Alterar_Estado(ByVal Carta_Porte As Integer, ByVal Serie As String, ByVal Estado As String, ByVal Observacoes As String, ByVal Operador As String, ByVal Data As DateTime)

        '*******************************************************************************************************
        '* Função permite alterar o Estado, o Operador e a Data associado a um carta de porte                  *
        '*******************************************************************************************************

        Using doCn As New SqlConnection(StringCnn)

            ' The connection is opened just for this call and is disposed at the end of the outer
            ' Using, even if ExecuteNonQuery throws.
            doCn.Open()
            Using doCmd As New SqlCommand("Alterar_Carta_Porte_Estado_Operador_Data", doCn)
                doCmd.CommandType = CommandType.StoredProcedure
                doCmd.Parameters.AddWithValue("@Carta_Porte", Carta_Porte)
                doCmd.Parameters.AddWithValue("@Serie", Serie)
                doCmd.Parameters.AddWithValue("@Estado", Estado)
                ' A Nothing Observacoes is sent as NULL. Unlike the NullValueDB calls in
                ' AnularCPCliente, an empty string is passed as given, and so is Operador.
                doCmd.Parameters.AddWithValue("@Observacoes", If(CObj(Observacoes), DBNull.Value))
                doCmd.Parameters.AddWithValue("@Operador", Operador)
                ' AddWithValue takes the parameter's type from the value, so @Data goes out as a
                ' date and time value with its time part intact.
                doCmd.Parameters.AddWithValue("@Data", Data)
                doCmd.ExecuteNonQuery()
            End Using

        End Using

    End Sub

    ''' <summary>
    ''' Has the same parameter shape as the five-argument Alterar_Estado but a different meaning.
    ''' Here the fifth string is Operador, while there the third string is Validacao. A wrong name
    ''' compiles and shifts every value by one position.
    ''' </summary>
    Public Sub AlterarEstado(ByVal Carta_Porte As Integer, ByVal Serie As String, ByVal Estado As String, ByVal Observacoes As String, ByVal Operador As String)

        '*******************************************************************************************************
        '* Função que permite alterar o estado de um Carta de Porte com registo do Operador                    *
        '*******************************************************************************************************

        Using doCn As New SqlConnection(StringCnn)
            doCn.Open()
            Using doCmd As New SqlCommand("Alterar_Carta_Porte_Estado_Operador", doCn)

                doCmd.CommandType = CommandType.StoredProcedure
                doCmd.Parameters.AddWithValue("@Carta_Porte", Carta_Porte)
                doCmd.Parameters.AddWithValue("@Serie", Serie)
                doCmd.Parameters.AddWithValue("@Estado", Estado)
                ' Observacoes gets the same Nothing-to-DBNull mapping as in Alterar_Estado above.
                ' Operador is sent unchanged.
                doCmd.Parameters.AddWithValue("@Observacoes", If(CObj(Observacoes), DBNull.Value))
                doCmd.Parameters.AddWithValue("@Operador", Operador)
                doCmd.ExecuteNonQuery()

            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Calls the same procedure, Alterar_Carta_Porte_Estado, as the four-argument Alterar_Estado
    ''' below, but through SqlClient. Only this version turns a Nothing Observacoes into DBNull.
    ''' </summary>
    Public Sub AlterarEstado(ByVal Carta_Porte As Integer, ByVal Serie As String, ByVal Estado As String, ByVal Observacoes As String)

        '*******************************************************************************************************
        '* Função que permite alterar o estado de uma carta de Porte. Regista também a observação e            *
        '* regista também a data de alteração do estado                                                        *
        '*******************************************************************************************************

        Using doCn As New SqlConnection(StringCnn)
            doCn.Open()
            Using doCmd As New SqlCommand("Alterar_Carta_Porte_Estado", doCn)

                doCmd.CommandType = CommandType.StoredProcedure
                doCmd.Parameters.AddWithValue("@Carta_Porte", Carta_Porte)
                doCmd.Parameters.AddWithValue("@Serie", Serie)
                doCmd.Parameters.AddWithValue("@Estado", Estado)
                doCmd.Parameters.AddWithValue("@Observacoes", If(CObj(Observacoes), DBNull.Value))
                doCmd.ExecuteNonQuery()

            End Using
        End Using

    End Sub

    Public Sub Alterar_Estado(ByVal Carta_Porte As Integer, ByVal Serie As String, ByVal Estado As String, ByVal Observacoes As String)

        '*******************************************************************************************************
        '* Altera o estado de uma carta de Porte                                                               *
        '*******************************************************************************************************

        Using defaultCmd As DbCommand = defaultDB.GetStoredProcCommand("Alterar_Carta_Porte_Estado")
            ' Parameters are named without the @ prefix, and defaultDB builds them from this name,
            ' the DbType and the value.
            defaultDB.AddInParameter(defaultCmd, "Carta_Porte", DbType.Int32, Carta_Porte)
            defaultDB.AddInParameter(defaultCmd, "Serie", DbType.String, Serie)
            defaultDB.AddInParameter(defaultCmd, "Estado", DbType.String, Estado)
            ' Observacoes goes through as given, with no DBNull mapping. A caller that needs NULL
            ' semantics the same as AlterarEstado's must check how defaultDB treats Nothing.
            defaultDB.AddInParameter(defaultCmd, "Observacoes", DbType.String, Observacoes)
            defaultDB.ExecuteNonQuery(defaultCmd)
        End Using

    End Sub

    ''' <summary>
    ''' Validacao sits between Serie and Estado, and every argument after the number is a String.
    ''' Swapping two of them still compiles, and the procedure stores the values in the wrong
    ''' columns.
    ''' </summary>
    Public Sub Alterar_Estado(ByVal Carta_Porte As Integer, ByVal Serie As String, ByVal Validacao As String, ByVal Estado As String, ByVal Observacoes As String)

        Using defaultCmd As DbCommand = defaultDB.GetStoredProcCommand("Alterar_Carta_Porte_Estado_Validacao")
            defaultDB.AddInParameter(defaultCmd, "Carta_Porte", DbType.Int32, Carta_Porte)
            defaultDB.AddInParameter(defaultCmd, "Serie", DbType.String, Serie)
            defaultDB.AddInParameter(defaultCmd, "Validacao", DbType.String, Validacao)
            defaultDB.AddInParameter(defaultCmd, "Estado", DbType.String, Estado)
            defaultDB.AddInParameter(defaultCmd, "Observacoes", DbType.String, Observacoes)
            defaultDB.ExecuteNonQuery(defaultCmd)
        End Using

    End Sub

    ''' <summary>
    ''' Passes Cliente and Operador exactly as received, with no NullValueDB mapping, unlike
    ''' AnularCPCliente.
    ''' </summary>
    Public Sub Anular(ByVal Carta_Porte As Integer, ByVal Serie As String, ByVal Cliente As String, ByVal Operador As String)

        '*******************************************************************************************************
        '* Esta função permite anular uma carta de porte                                                       *
        '*******************************************************************************************************

        Using doCn As New SqlConnection(StringCnn)
            doCn.Open()
            Using doCmd As New SqlCommand("Anular_CP", doCn)

                doCmd.CommandType = CommandType.StoredProcedure
                doCmd.Parameters.AddWithValue("@Carta_Porte", Carta_Porte)
                doCmd.Parameters.AddWithValue("@Serie", Serie)
                doCmd.Parameters.AddWithValue("@Cliente", Cliente) 'no caso master / admin ñ terá codigo de cliente
                doCmd.Parameters.AddWithValue("@Operador", Operador)
                doCmd.ExecuteNonQuery()

            End Using
        End Using

    End Sub

    Public Sub AnularCPCliente(ByVal ID As System.Nullable(Of Guid), ByVal Numero As String, ByVal Cliente As String)

        '*******************************************************************************************************
        '* Pedido de anulação de Carta de Porte por um determinado cliente. A Carta de Porte é marcada         *
        '* para Eliminar. Depois o serviço de ZZZAnular_CP procede à sua anulação efectiva                     *
        '*******************************************************************************************************

        Using doCn As New SqlConnection(StringCnn)

            doCn.Open()
            Using doCmd As New SqlCommand("AnularCPCliente", doCn)
                doCmd.CommandType = CommandType.StoredProcedure
                ' Both a missing ID and Guid.Empty are sent as NULL. For example, New Guid() and
                ' Nothing give the same call, and only a real Guid is passed through.
                doCmd.Parameters.AddWithValue("@ID", If(ID Is Nothing OrElse ID = Guid.Empty, DBNull.Value, ID))
                ' Numero and Cliente go through NullValueDB, the same helper
                ' PesquisaNumeroCartaPorteExt uses for Empresa, unlike the bare AddWithValue calls
                ' in the other methods.
                doCmd.Parameters.AddWithValue("@Numero", NullValueDB(Numero))
                doCmd.Parameters.AddWithValue("@Cliente", NullValueDB(Cliente))
                doCmd.ExecuteNonQuery()

            End Using
        End Using

    End Sub

    Public Function Fecho_Dia(ByVal Cliente As String, ByVal Dia As Date) As DataTable

        '*******************************************************************************************************
        '* Função que permite obter o Fecho do Dia de determinado Cliente                                      *
        '*******************************************************************************************************

        Using defaultCmd As DbCommand = defaultDB.GetStoredProcCommand("Ver_Carta_Porte_Fecho")
            ' Cliente is sent as given.
            defaultDB.AddInParameter(defaultCmd, "Cliente", DbType.String, Cliente)
            ' The full Dia value, time included, is sent, and nothing here truncates it to the
            ' start of the day.
            defaultDB.AddInParameter(defaultCmd, "Data", DbType.DateTime, Dia)
            ' Only the first result set is returned. This assumes the procedure yields at least
            ' one result set, because indexing an empty Tables collection throws.
            Return defaultDB.ExecuteDataSet(defaultCmd).Tables(0)
        End Using

    End Function

    Public Function PesquisaNumeroCartaPorteExt(ByVal Numero_Carta_Porte_Ext As String, ByVal Empresa As String) As clsCartas_Porte

        '*******************************************************************************************************
        '* Pesquisa o Numero da Carta de Porte Externa                                                         *
        '******************************************************************************************************* 

        Dim oDo As clsCartas_Porte = Nothing

        Using doCn As New SqlConnection(StringCnn)

            doCn.Open()
            Using doCmd As New SqlCommand("PesquisaNumeroCartaPorteExt", doCn)

                doCmd.CommandType = CommandType.StoredProcedure
                ' The external number is sent as given, while Empresa goes through NullValueDB.
                doCmd.Parameters.AddWithValue("@Numero_Carta_Porte_Ext", Numero_Carta_Porte_Ext)
                doCmd.Parameters.AddWithValue("@Empresa", NullValueDB(Empresa))
                Using dr As SqlDataReader = doCmd.ExecuteReader()
                    ' Only the first row is read, and any further rows are ignored. With no row,
                    ' oDo stays Nothing, so callers must check for Nothing.
                    If dr.Read Then
                        oDo = New clsCartas_Porte()
                        ' Columns are read by position: 0 to Serie, 1 to Carta_Porte and 2 to
                        ' CartaPorte. Changing the procedure's column order breaks this mapping. A
                        ' DBNull in any of these columns makes CStr or CInt throw.
                        oDo.Serie = CStr(dr.Item(0))
                        oDo.Carta_Porte = CInt(dr.Item(1))
                        oDo.CartaPorte = CStr(dr.Item(2))
                    End If
                End Using

            End Using
        End Using
        ' The object holds values copied out of the reader, so it stays usable after the reader
        ' and connection have been disposed.
        Return oDo

    End Function

    ''' <summary>
    ''' Only ID is filled in on the returned object, and its other members keep their defaults.
    ''' </summary>
    Public Function PesquisaCartaPorteID(ByVal CartaPorte As String) As clsCartas_Porte

        '*******************************************************************************************************
        '* Pesquisa a ID da Carta de Porte                                                                     *
        '******************************************************************************************************* 

        Dim oDo As clsCartas_Porte = Nothing

        Using doCn As New SqlConnection(StringCnn)
            doCn.Open()
            Using doCmd As New SqlCommand("PesquisaCartaPorteID", doCn)

                doCmd.CommandType = CommandType.StoredProcedure
                ' The carta de porte text is sent as given, so a Nothing value is not turned into
                ' DBNull here.
                doCmd.Parameters.AddWithValue("@CartaPorte", CartaPorte)
                Using dr As SqlDataReader = doCmd.ExecuteReader()
                    ' Reads at most one row and returns Nothing when none comes back.
                    If dr.Read Then
                        oDo = New clsCartas_Porte()
                        ' ToString turns the first column into text, so a DBNull gives an empty
                        ' string instead of an exception. For example, a Guid value becomes its
                        ' standard text form.
                        oDo.ID = dr.Item(0).ToString
                    End If
                End Using

            End Using
        End Using
        Return oDo

    End Function


End Class
