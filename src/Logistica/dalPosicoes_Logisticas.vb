' Data access for logistic positions: insert, change, delete, list and single-record read, each
' done through its own stored procedure. Each data method opens its own connection from StringCnn,
' runs one command or adapter fill, and lets the Using blocks close and dispose it, so no
' connection is held between calls. The write methods take a clsPosicao_Logistica and send its
' Posicao_Logistica and Descricao values. The read methods turn the filled DataTable into objects
' through getLista and getFicha. GetInstance hands out a single shared instance.
Option Explicit On

Imports System.Data.SqlClient
Imports Classes.Logistica

Namespace Logistica
Public Class dalPosicoes_Logisticas
    Inherits dalBase

    Private Shared MinhaInstancia As dalPosicoes_Logisticas

    ''' <summary>
    ''' Creates the shared instance on first use and returns the same object on every later call.
    ''' </summary>
    Public Shared Function GetInstance() As dalPosicoes_Logisticas
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New dalPosicoes_Logisticas()
        End If
        Return MinhaInstancia
    End Function

    Public Sub Inserir(ByVal umPosicao_Logistica As clsPosicao_Logistica, Optional ByRef conn As SqlConnection = Nothing,
                    Optional ByRef trans As SqlTransaction = Nothing)

        Using cn = New SqlConnection(StringCnn)
            cn.Open()
            Using cm As SqlCommand = New SqlCommand("Inserir_Posicao_Logistica", cn)

                cm.CommandType = CommandType.StoredProcedure

                ' Both values pass through NullValueDB before binding; Alterar binds the same two
                ' parameters and differs only in the procedure it runs.
                cm.Parameters.AddWithValue("@Posicao_Logistica", NullValueDB(umPosicao_Logistica.Posicao_Logistica))
                cm.Parameters.AddWithValue("@Descricao", NullValueDB(umPosicao_Logistica.Descricao))
                ' The affected-row count from ExecuteNonQuery is discarded, so a call that changes
                ' no row raises no error here.
                cm.ExecuteNonQuery()
                cn.Close()
            End Using
        End Using

    End Sub

    Public Sub Eliminar(Posicao_Logistica As String, Optional ByRef conn As SqlConnection = Nothing,
                    Optional ByRef trans As SqlTransaction = Nothing)

        Using cn = New SqlConnection(StringCnn)

            cn.Open()
            Using cm As SqlCommand = New SqlCommand("Eliminar_Posicao_Logistica", cn)

                cm.CommandType = CommandType.StoredProcedure

                ' The key is bound as given, without the NullValueDB wrapping that the write
                ' methods use.
                cm.Parameters.AddWithValue("@Posicao_Logistica", Posicao_Logistica)
                cm.ExecuteNonQuery()
                cn.Close()
            End Using
        End Using

    End Sub

    Public Sub Alterar(ByVal umPosicao_Logistica As clsPosicao_Logistica, Optional ByRef conn As SqlConnection = Nothing,
                    Optional ByRef trans As SqlTransaction = Nothing)

        Using cn = New SqlConnection(StringCnn)
            cn.Open()
            Using cm As SqlCommand = New SqlCommand("Alterar_Posicao_Logistica", cn)

                cm.CommandType = CommandType.StoredProcedure

                cm.Parameters.AddWithValue("@Posicao_Logistica", NullValueDB(umPosicao_Logistica.Posicao_Logistica))
                cm.Parameters.AddWithValue("@Descricao", NullValueDB(umPosicao_Logistica.Descricao))
                cm.ExecuteNonQuery()
                cn.Close()
            End Using
        End Using

    End Sub

    Public Function Lista(Optional ByRef conn As SqlConnection = Nothing,
                    Optional ByRef trans As SqlTransaction = Nothing) As List(Of clsPosicao_Logistica)
        ' This empty list is replaced by the getLista result, so what comes back for an empty
        ' table depends on getLista.
        Dim resultado As List(Of clsPosicao_Logistica) = New List(Of clsPosicao_Logistica)

        Using dt = New DataTable

            Using cn_new = New SqlConnection(StringCnn)
                cn_new.Open()
                Using da As SqlDataAdapter = New SqlDataAdapter("ver_Posicoes_Logisticas", cn_new)

                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.Fill(dt)
                    cn_new.Close()
                End Using
            End Using
            resultado = getLista(Of clsPosicao_Logistica)(dt)
        End Using

        Return resultado
    End Function

    Public Function Ficha(Posicao_Logistica As String, Optional ByRef conn As SqlConnection = Nothing,
                    Optional ByRef trans As SqlTransaction = Nothing) As clsPosicao_Logistica

        Dim resultado As clsPosicao_Logistica = Nothing

        Using dt = New DataTable

            Using cn_new = New SqlConnection(StringCnn)
                cn_new.Open()
                Using da As SqlDataAdapter = New SqlDataAdapter("ver_Posicao_Logistica", cn_new)

                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    ' Posicao_Logistica is the only filter sent, and the returned object is
                    ' whatever getFicha builds from the filled table.
                    da.SelectCommand.Parameters.AddWithValue("@Posicao_Logistica", Posicao_Logistica)

                    da.Fill(dt)
                    cn_new.Close()
                End Using
            End Using

            resultado = getFicha(Of clsPosicao_Logistica)(dt)
        End Using

        Return resultado

    End Function

End Class
End Namespace
