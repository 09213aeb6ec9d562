Imports System.Data.SqlClient

''' <summary>
''' Data-access class for scanning sessions: it creates and closes them, records boxes, errors and
''' barcode readings, and reads them back. Each method opens its own connection and calls one stored
''' procedure, with no transaction.
''' </summary>
Public Class SessoesPicagem
    Inherits dalBase
    Private Shared MinhaInstancia As SessoesPicagem

    ''' <summary>
    ''' Creates the shared instance on the first call and returns that same object on every later
    ''' call.
    ''' </summary>
    Public Shared Function GetInstance() As SessoesPicagem
        If MinhaInstancia Is Nothing Then MinhaInstancia = New SessoesPicagem
        Return MinhaInstancia
    End Function

    ''' <summary>
    ''' Creates a session for Operador and Empresa. The first column of the first row the procedure
    ''' returns is written back into umaSesso.Sessao, so the caller's object holds the new key
    ''' afterwards.
    ''' </summary>
    Public Sub Inserir(ByVal umaSesso As Classes.SessaoPicagem)
        Using CNN As New SqlConnection(StringCnn)
            CNN.Open()
            Using CMD As New SqlCommand("InsertSessaoPicagem", CNN)
                CMD.CommandType = CommandType.StoredProcedure
                CMD.Parameters.AddWithValue("@Operador", umaSesso.Operador)
                CMD.Parameters.AddWithValue("@Empresa", umaSesso.Empresa)
                umaSesso.Sessao = CMD.ExecuteScalar
            End Using
            CNN.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Records one box for a session. Sessao is the key that Inserir writes back, and the Serie
    ''' plus Carta_Porte pair is what Ficha later uses to attach the box to its carta porte.
    ''' </summary>
    Public Sub InserirCaixa(ByVal umaCaixa As Classes.SessaoPicagemCaixa)
        Using CNN As New SqlConnection(StringCnn)
            CNN.Open()
            Using CMD As New SqlCommand("InsertSessaoPicagemCaixa", CNN)
                CMD.CommandType = CommandType.StoredProcedure
                CMD.Parameters.AddWithValue("@Sessao", umaCaixa.Sessao)
                CMD.Parameters.AddWithValue("@Serie", umaCaixa.Serie)
                CMD.Parameters.AddWithValue("@Carta_Porte", umaCaixa.Carta_Porte)
                CMD.Parameters.AddWithValue("@Pacote", umaCaixa.Pacote)
                CMD.ExecuteNonQuery()
            End Using
            CNN.Close()
        End Using
    End Sub
    ''' <summary>
    ''' Logs an error of kind Tipo, with text Erro, against the session key Sessao.
    ''' </summary>
    Public Sub InserirErro(ByVal umErro As Classes.SessaoPicagemErro)
        Using CNN As New SqlConnection(StringCnn)
            CNN.Open()
            Using CMD As New SqlCommand("InsertSessaoPicagemErro", CNN)
                CMD.CommandType = CommandType.StoredProcedure
                CMD.Parameters.AddWithValue("@Sessao", umErro.Sessao)
                CMD.Parameters.AddWithValue("@Tipo", umErro.Tipo)
                CMD.Parameters.AddWithValue("@Erro", umErro.Erro)
                CMD.ExecuteNonQuery()
            End Using
            CNN.Close()
        End Using
    End Sub
    ''' <summary>
    ''' Registers a single barcode reading. InserirLeituras builds the same parameters for each
    ''' item, so a change to the procedure's parameters must be made in both places.
    ''' </summary>
    Public Sub InserirLeitura(ByVal umaPicagem As Classes.Picagem)
        Using CNN As New SqlConnection(StringCnn)
            CNN.Open()
            Using CMD As New SqlCommand("RegistarSessaoPicagemLeitura", CNN)
                CMD.CommandType = CommandType.StoredProcedure
                CMD.Parameters.AddWithValue("@Barcode", umaPicagem.Barcode)
                CMD.Parameters.AddWithValue("@Operador", umaPicagem.Operador)
                ' An empty or Nothing Estado, Localizacao or SessaoPicagem is sent as DBNull, so
                ' the procedure receives SQL NULL instead of an empty string. Barcode, Operador
                ' and Data are passed unchanged.
                CMD.Parameters.AddWithValue("@Estado", If(String.IsNullOrEmpty(umaPicagem.Estado), DBNull.Value, umaPicagem.Estado))
                CMD.Parameters.AddWithValue("@Data", umaPicagem.Data)
                CMD.Parameters.AddWithValue("@Localizacao", If(String.IsNullOrEmpty(umaPicagem.Localizacao), DBNull.Value, umaPicagem.Localizacao))
                CMD.Parameters.AddWithValue("@SessaoPicagem", If(String.IsNullOrEmpty(umaPicagem.SessaoPicagem), DBNull.Value, umaPicagem.SessaoPicagem))
                CMD.ExecuteNonQuery()
            End Using
            CNN.Close()
        End Using
    End Sub
    ''' <summary>
    ''' Registers many readings over one open connection, with one command per reading, so each
    ''' reading is stored on its own. A reading that throws is added to the returned list with its
    ''' barcode and message, and the rest continue. An empty result means every reading was stored.
    ''' A failure to open the connection is not caught.
    ''' </summary>
    Public Function InserirLeituras(leituras As List(Of Classes.Picagem)) As List(Of Classes.ErroPicagem)
        Dim lstErros As New List(Of Classes.ErroPicagem)
        Using CNN As New SqlConnection(StringCnn)
            CNN.Open()
            leituras.ForEach(Sub(umaPicagem)
                                 Try
                                     Using CMD As New SqlCommand("RegistarSessaoPicagemLeitura", CNN)
                                         CMD.CommandType = CommandType.StoredProcedure
                                         CMD.Parameters.AddWithValue("@Barcode", umaPicagem.Barcode)
                                         CMD.Parameters.AddWithValue("@Operador", umaPicagem.Operador)
                                         CMD.Parameters.AddWithValue("@Estado", If(String.IsNullOrEmpty(umaPicagem.Estado), DBNull.Value, umaPicagem.Estado))
                                         CMD.Parameters.AddWithValue("@Data", umaPicagem.Data)
                                         CMD.Parameters.AddWithValue("@Localizacao", If(String.IsNullOrEmpty(umaPicagem.Localizacao), DBNull.Value, umaPicagem.Localizacao))
                                         CMD.Parameters.AddWithValue("@SessaoPicagem", If(String.IsNullOrEmpty(umaPicagem.SessaoPicagem), DBNull.Value, umaPicagem.SessaoPicagem))
                                         CMD.ExecuteNonQuery()
                                     End Using
                                 Catch ex As Exception
                                     lstErros.Add(New Classes.ErroPicagem() With {.Erro = ex.Message, .BarCode = umaPicagem.Barcode})

                                 End Try
                             End Sub)
            CNN.Close()
        End Using
        Return lstErros
    End Function
    ''' <summary>
    ''' Loads one session from getSessaoPicagem, which must return four result sets in this order:
    ''' the session, its boxes, its errors and its cartas porte. Returns Nothing when getFicha finds
    ''' no session in the first set.
    ''' </summary>
    Public Function Ficha(Sessao As String) As Classes.SessaoPicagem
        Dim umaSessao As Classes.SessaoPicagem = Nothing
        Using Ds As New DataSet
            Using CNN As New SqlConnection(StringCnn)
                CNN.Open()
                Using DA As New SqlDataAdapter("getSessaoPicagem", CNN)
                    DA.SelectCommand.CommandType = CommandType.StoredProcedure
                    DA.SelectCommand.Parameters.AddWithValue("@Sessao", Sessao)
                    DA.Fill(Ds)
                End Using
                CNN.Close()
            End Using
            If Not Ds Is Nothing Then
                ' Tables(0) throws if the procedure returned no result set. Tables(1) to Tables(3)
                ' are read only after a session was found, and then all three must exist.
                umaSessao = getFicha(Of Classes.SessaoPicagem)(Ds.Tables(0), "")
                If Not umaSessao Is Nothing Then
                    With Ds
                        Dim Caixas As List(Of Classes.SessaoPicagemCaixa) = getLista(Of Classes.SessaoPicagemCaixa)(.Tables(1), "")
                        umaSessao.Erros = getLista(Of Classes.SessaoPicagemErro)(.Tables(2), "")
                        umaSessao.CartasPorte = getLista(Of Classes.SessaoPicagemCartaPorte)(.Tables(3), "")
                        ' Each carta porte gets the boxes with the same Serie and Carta_Porte. For
                        ' Serie "A" and Carta_Porte "10", a box with "A"/"10" is attached and one
                        ' with "B"/"10" is not. Boxes that match no carta porte are left out, and
                        ' if either list is Nothing no carta porte gets boxes.
                        If (Not umaSessao.CartasPorte Is Nothing) AndAlso (Not Caixas Is Nothing) Then umaSessao.CartasPorte.ForEach(Sub(cartaporte)
                                                                                                                                         cartaporte.Caixas = Caixas.Where(Function(x) x.Serie = cartaporte.Serie And x.Carta_Porte = cartaporte.Carta_Porte).ToList
                                                                                                                                     End Sub)
                    End With
                End If
            End If
        End Using
        Return umaSessao
    End Function
    ''' <summary>
    ''' Lists sessions from getSessoesPicagemEmpresaAbertas for a company and branch, sending both
    ''' values as given. The result is whatever getLista builds from the first result set.
    ''' </summary>
    Public Function Lista(Empresa As String, Filial As String) As List(Of Classes.SessaoPicagem)
        Dim minhaLista As List(Of Classes.SessaoPicagem) = Nothing
        Using Ds As New DataSet
            Using CNN As New SqlConnection(StringCnn)
                CNN.Open()
                Using DA As New SqlDataAdapter("getSessoesPicagemEmpresaAbertas", CNN)
                    DA.SelectCommand.CommandType = CommandType.StoredProcedure
                    DA.SelectCommand.Parameters.AddWithValue("@Empresa", Empresa)
                    DA.SelectCommand.Parameters.AddWithValue("@Filial", Filial)
                    DA.Fill(Ds)
                End Using
                CNN.Close()
            End Using
            If Not Ds Is Nothing Then
                minhaLista = getLista(Of Classes.SessaoPicagem)(Ds.Tables(0), "")
            End If
        End Using
        Return minhaLista
    End Function
    ''' <summary>
    ''' Lists sessions through getSessoesPicagem. An empty Empresa and a Dia without a value are
    ''' sent as NULL, while Filial is sent as given. Only the optional Dia sets this overload apart
    ''' from the one above.
    ''' </summary>
    Public Function Lista(Empresa As String, Dia As Date?, Filial As String) As List(Of Classes.SessaoPicagem)
        Dim minhaLista As List(Of Classes.SessaoPicagem) = Nothing
        Using Ds As New DataSet
            Using CNN As New SqlConnection(StringCnn)
                CNN.Open()
                Using DA As New SqlDataAdapter("getSessoesPicagem", CNN)
                    DA.SelectCommand.CommandType = CommandType.StoredProcedure
                    DA.SelectCommand.Parameters.AddWithValue("@Empresa", If(String.IsNullOrEmpty(Empresa), DBNull.Value, Empresa))
                    DA.SelectCommand.Parameters.AddWithValue("@Dia", If(Not Dia.HasValue, DBNull.Value, Dia))
                    DA.SelectCommand.Parameters.AddWithValue("@Filial", Filial)
                    DA.Fill(Ds)
                End Using
                CNN.Close()
            End Using
            If Not Ds Is Nothing Then
                minhaLista = getLista(Of Classes.SessaoPicagem)(Ds.Tables(0), "")
            End If
        End Using
        Return minhaLista
    End Function
    ''' <summary>
    ''' Closes the session with the given key through FecharSessaoPicagem; nothing is read back.
    ''' </summary>
    Public Sub Fechar(ByVal Sessao As String)
        Using CNN As New SqlConnection(StringCnn)
            CNN.Open()
            Using CMD As New SqlCommand("FecharSessaoPicagem", CNN)
                CMD.CommandType = CommandType.StoredProcedure
                CMD.Parameters.AddWithValue("@Sessao", Sessao)
                CMD.ExecuteNonQuery()
            End Using
            CNN.Close()
        End Using
    End Sub
    ''' <summary>
    ''' Removes one carta porte from a session and passes Operador along to the procedure. It is a
    ''' single call, so no transaction is opened here.
    ''' </summary>
    Public Sub EliminarCartaPorte(SessaoPicagem As String, CartaPorte As String, Operador As String)
        Using CNN As New SqlConnection(StringCnn)
            CNN.Open()
            Using CMD As New SqlCommand("EliminarSessaoPicagemCartaPorte", CNN)
                CMD.CommandType = CommandType.StoredProcedure
                CMD.Parameters.AddWithValue("@SessaoPicagem", SessaoPicagem)
                CMD.Parameters.AddWithValue("@CartaPorte", CartaPorte)
                CMD.Parameters.AddWithValue("@Operador", Operador)
                CMD.ExecuteNonQuery()
            End Using
            CNN.Close()
        End Using
    End Sub
End Class
