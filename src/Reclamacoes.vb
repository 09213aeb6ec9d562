' Data access for complaints: complaint types, saving, closing and reopening complaints, their
' attachments, and tabular lists of open and historical complaints, all through stored procedures
' on connections opened from StringCnn. Saving sends the whole Reclamacao, serialized by
' TextFormatHelper, as one parameter and stores the procedure's scalar result as its Numero;
' Inserir and Alterar only set its Novo flag in memory. Gravar, Fechar and Reabrir run inside a
' transaction that is committed after the command returns, while the attachment calls run without
' one. The list methods return raw DataTables, and disposing them is left to the caller.
Option Explicit On

Imports Classes
Imports Transportes.Global.Common.TextFormat

Public Class Reclamacoes
    Inherits dalBase

    Private Shared MinhaInstancia As Reclamacoes
    Shared Function GetInstance() As Reclamacoes
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New Reclamacoes()
        End If
        Return MinhaInstancia
    End Function

    Public Function getTiposReclamacao() As List(Of TipoReclamacao)

        Dim resultado As List(Of TipoReclamacao) = New List(Of TipoReclamacao)

        Using dt As DataTable = New DataTable

            Using cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(StringCnn)

                cn.Open()

                Using da As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter("getTiposReclamacao", cn)

                    da.SelectCommand.CommandType = CommandType.StoredProcedure

                    da.Fill(dt)

                    cn.Close()

                End Using

            End Using

            If dt IsNot Nothing Then

                resultado = getLista(Of TipoReclamacao)(dt)

            End If

        End Using

        Return resultado

    End Function

    ''' <summary>
    ''' Looks up one complaint type by its Tipo key; the returned object is whatever getFicha builds
    ''' from the table, and it is read before the Using block disposes that table.
    ''' </summary>
    Public Function getTipoReclamacao(Tipo As Int16) As TipoReclamacao

        Dim resultado As List(Of TipoReclamacao) = New List(Of TipoReclamacao)

        Using dt As DataTable = New DataTable

            Using cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(StringCnn)

                cn.Open()

                Using da As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter("getTipoReclamacao", cn)

                    da.SelectCommand.CommandType = CommandType.StoredProcedure

                    da.SelectCommand.Parameters.AddWithValue("Tipo", Tipo)

                    da.Fill(dt)

                    cn.Close()

                End Using

            End Using

            Return getFicha(Of TipoReclamacao)(dt)

        End Using

    End Function

    Public Sub Gravar(umaReclamacao As Reclamacao)

        Using cn As New SqlClient.SqlConnection(StringCnn)
            cn.Open()

            Using trn As SqlClient.SqlTransaction = cn.BeginTransaction()

                Using cm As SqlClient.SqlCommand = New SqlClient.SqlCommand("GravarReclamacao", cn, trn)

                    cm.CommandType = CommandType.StoredProcedure
                    ' The whole complaint goes to the procedure as a single serialized text value
                    ' rather than as individual parameters.
                    cm.Parameters.AddWithValue("@umaReclamacao", TextFormatHelper.SerializeObject(Of Reclamacao)(umaReclamacao))

                    ' Novo is cleared only after ExecuteScalar succeeds; if ExecuteScalar throws,
                    ' the transaction is disposed without Commit, which rolls it back, and Numero
                    ' and Novo keep their old values.
                    umaReclamacao.Numero = cm.ExecuteScalar()
                    umaReclamacao.Novo = False

                End Using

                trn.Commit()

            End Using
        End Using

    End Sub

    Public Sub Fechar(umaReclamacao As Reclamacao)

        Using cn As New SqlClient.SqlConnection(StringCnn)
            cn.Open()

            Using trn As SqlClient.SqlTransaction = cn.BeginTransaction()

                Using cm As SqlClient.SqlCommand = New SqlClient.SqlCommand("FecharReclamacao", cn, trn)

                    cm.CommandType = CommandType.StoredProcedure
                    cm.Parameters.AddWithValue("@ID", umaReclamacao.Id)
                    ' ObservacoesFecho and Operador are sent as they are. A Nothing value is
                    ' sent as NULL.
                    cm.Parameters.AddWithValue("@ObservacoesFecho", If(umaReclamacao.ObservacoesFecho, CObj(DBNull.Value)))
                    cm.Parameters.AddWithValue("@Operador", If(umaReclamacao.Operador, CObj(DBNull.Value)))

                    ' Commit below runs only if this call returns; an exception leaves the
                    ' transaction to roll back when its Using block disposes it.
                    cm.ExecuteNonQuery()

                End Using

                trn.Commit()

            End Using
        End Using


    End Sub

    Public Sub Inserir(umaReclamacao As Reclamacao)

        umaReclamacao.Novo = True

    End Sub

    Public Sub Alterar(umaReclamacao As Reclamacao)

        umaReclamacao.Novo = False

    End Sub

    Public Sub EliminarAnexo(umAnexo As ReclamacaoAnexo)

        Using cn As New SqlClient.SqlConnection(StringCnn)
            cn.Open()

            Using cm As SqlClient.SqlCommand = New SqlClient.SqlCommand("EliminarReclamacaoAnexo", cn)

                cm.CommandType = CommandType.StoredProcedure
                ' Runs without a transaction, and Anexo and Operador are bound as they are, with
                ' no NullValueDB conversion.
                cm.Parameters.AddWithValue("@Anexo", umAnexo.Anexo)
                cm.Parameters.AddWithValue("@Operador", umAnexo.Operador)

                cm.ExecuteNonQuery()

            End Using
        End Using

    End Sub

    Public Sub InserirAnexo(umAnexo As ReclamacaoAnexo)

        Using cn As New SqlClient.SqlConnection(StringCnn)
            cn.Open()

            Using cm As SqlClient.SqlCommand = New SqlClient.SqlCommand("gravarReclamacaoAnexo", cn)

                cm.CommandType = CommandType.StoredProcedure
                cm.Parameters.AddWithValue("@Reclamacao", umAnexo.Reclamacao)
                ' Only Anexo is wrapped with NullValueDB, while the other values are bound
                ' directly; the procedure's scalar result is then written back into umAnexo.Anexo,
                ' so the caller's object carries that value afterwards.
                cm.Parameters.AddWithValue("@Anexo", NullValueDB(umAnexo.Anexo))
                cm.Parameters.AddWithValue("@Nome", umAnexo.Nome)
                cm.Parameters.AddWithValue("@Caminho", umAnexo.Caminho)
                cm.Parameters.AddWithValue("@Operador", umAnexo.Operador)

                umAnexo.Anexo = cm.ExecuteScalar()
            End Using
        End Using

    End Sub

    Public Function ListaAbertas() As DataTable

        ' Created outside any Using because it is returned: the caller owns this table and must
        ' dispose it.
        Dim resultado As New DataTable()

        Using cn As New SqlClient.SqlConnection(StringCnn)
            cn.Open()

            Using da As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter("getReclamacoesAbertas", cn)

                da.SelectCommand.CommandType = CommandType.StoredProcedure

                da.Fill(resultado)

            End Using
        End Using

        Return resultado

    End Function

    Public Function ListaHistorico(DataInicio As Date, DataFim As Date) As DataTable

        Dim resultado As New DataTable()

        Using cn As New SqlClient.SqlConnection(StringCnn)
            cn.Open()

            Using da As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter("getReclamacoesHistorico", cn)

                da.SelectCommand.CommandType = CommandType.StoredProcedure

                ' Both dates are bound directly with no null handling, so the range is whatever
                ' the caller passes.
                da.SelectCommand.Parameters.AddWithValue("@DataInicio", DataInicio)
                da.SelectCommand.Parameters.AddWithValue("@DataFim", DataFim)

                da.Fill(resultado)

            End Using
        End Using

        Return resultado

    End Function

    Public Sub Reabrir(umaReclamacao As Reclamacao)

        Using cn As New SqlClient.SqlConnection(StringCnn)
            cn.Open()

            Using trn As SqlClient.SqlTransaction = cn.BeginTransaction()

                Using cm As SqlClient.SqlCommand = New SqlClient.SqlCommand("ReabrirReclamacao", cn, trn)

                    cm.CommandType = CommandType.StoredProcedure
                    ' Same shape as Fechar without the closing notes: Id and Operador are bound as
                    ' they are, and Commit runs only after ExecuteNonQuery returns.
                    cm.Parameters.AddWithValue("@ID", umaReclamacao.Id)
                    cm.Parameters.AddWithValue("@Operador", umaReclamacao.Operador)

                    cm.ExecuteNonQuery()

                End Using

                trn.Commit()

            End Using
        End Using


    End Sub

End Class
