' Reads and updates Cartas_Porte data through SQL Server stored procedures: it records a proof of
' delivery, lists COD records, changes a service, and builds client objects from result rows. Each
' public method opens its own SqlConnection from DALConn.StringCnn, runs one procedure and
' disposes the connection, so calls share no state and can come in any order.
Imports Classes
Imports System.Data.SqlClient

Partial Public Class dalCartas_Porte
    Inherits dalBase


    Public Sub Registar_Provas_Entrega_Int(ByVal Serie As String, ByVal Carta_Porte As String, ByVal Assinatura As String, ByVal URL As String)
        Using dt As New DataTable
            Using Conn As New SqlConnection(DALConn.StringCnn)
                Conn.Open()
                Using cmd As New SqlCommand("Inserir_Prova_Entrega_Int", Conn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@Serie", Serie)
                    cmd.Parameters.AddWithValue("@Carta_Porte", Carta_Porte)
                    cmd.Parameters.AddWithValue("@Assinatura", Assinatura)
                    cmd.Parameters.AddWithValue("@Prova_Entrega", URL)
                    ' Any SQL error propagates to the caller, and the Using blocks still dispose
                    ' the command and connection.
                    cmd.ExecuteNonQuery()
                End Using
                Conn.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The table is created outside the Using, so it survives the connection; if the procedure
    ''' returns no rows, the caller gets an empty DataTable, not Nothing.
    ''' </summary>
    Public Function getCartasPorteCOD() As DataTable
        Dim dt As New DataTable
        Using Conn As New SqlConnection(DALConn.StringCnn)
            Conn.Open()
            Using Adapter2 As New SqlDataAdapter("Ver_Cartas_Porte_COD", Conn)
                Adapter2.SelectCommand.CommandType = CommandType.StoredProcedure
                Adapter2.Fill(dt)
            End Using
            Conn.Close()
        End Using

        Return dt
    End Function

    ''' <summary>
    ''' Here Carta_Porte is an Integer, whereas Registar_Provas_Entrega_Int takes it as a String.
    ''' </summary>
    Public Sub AlterarServico(ByVal Carta_Porte As Integer, ByVal Serie As String, ByVal Servico As String, ByVal Utilizador As String)
        Using conn As New SqlConnection(DALConn.StringCnn)
            conn.Open()
            Using cmd As New SqlCommand("Alterar_Carta_Porte_Servico", conn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Carta_Porte", Carta_Porte)
                cmd.Parameters.AddWithValue("@Serie", Serie)
                cmd.Parameters.AddWithValue("@Servico", Servico)
                cmd.Parameters.AddWithValue("@Utilizador", Utilizador)
                cmd.ExecuteNonQuery()
            End Using
            conn.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Find-or-add over the caller's list: a linear scan returns the first client with a matching
    ''' Username; otherwise a new client is appended and filled from Linha.
    ''' </summary>
    Private Function Pesquisa_Cliente_Lista(ByRef Lista As List(Of clsCliente_Cartas_Porte), ByVal username As String, ByRef Linha As DataRow) As clsCliente_Cartas_Porte
        Dim objCli As clsCliente_Cartas_Porte
        For Each cli As clsCliente_Cartas_Porte In Lista
            ' A later lookup only finds this client if callers pass the same value as the row's
            ' Username column.
            If cli.Username = username Then
                Return cli
            End If
        Next

        objCli = New clsCliente_Cartas_Porte
        ' The client is added before its fields are set, which is safe because the list holds the
        ' same object reference.
        Lista.Add(objCli)

        ' IIf evaluates both branches, so every column must exist in the row even when its value
        ' is DBNull; DBNull becomes Nothing.
        objCli.Username = IIf(Linha("Username") Is DBNull.Value, Nothing, Linha("Username"))
        objCli.Nome = IIf(Linha("Nome") Is DBNull.Value, Nothing, Linha("Nome"))
        objCli.Morada = IIf(Linha("Morada") Is DBNull.Value, Nothing, Linha("Morada"))
        objCli.CP = IIf(Linha("Codigo_Postal") Is DBNull.Value, Nothing, Linha("Codigo_Postal"))
        objCli.Cidade = IIf(Linha("Localidade") Is DBNull.Value, Nothing, Linha("Localidade"))
        objCli.Pais = IIf(Linha("Pais") Is DBNull.Value, Nothing, Linha("Pais"))
        objCli.Telefone = IIf(Linha("Telefone") Is DBNull.Value, Nothing, Linha("Telefone"))
        objCli.Email = IIf(Linha("Email") Is DBNull.Value, Nothing, Linha("Email"))
        objCli.Contacto = IIf(Linha("Contacto") Is DBNull.Value, Nothing, Linha("Contacto"))
        ' Unlike the other fields, a missing Filial becomes "" rather than Nothing.
        objCli.Filial = IIf(Linha("Filial") Is DBNull.Value, "", Linha("Filial"))

        Return objCli
    End Function

End Class
