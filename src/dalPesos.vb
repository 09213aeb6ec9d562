' Provides data access for weights identified by Servico, Pacote and Peso, with stored procedure
' commands for insert, update, delete, full list and single lookup. Inserir, Alterar and Eliminar
' send null or empty Servico and Pacote as DBNull, while Ficha sends them unchanged. Nothing is
' cached: each call runs its query and builds new objects. GetInstance returns one shared
' instance, created lazily on first use.
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.Common

Imports Classes


Public Class dalPesos
    Inherits dalBase
    Private Shared MinhaInstancia As dalPesos

    Public Shared Function GetInstance() As dalPesos
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New dalPesos()
        End If

        Return MinhaInstancia
    End Function

    ''' <summary>
    ''' Null or empty Servico and Pacote become DBNull, and Peso is sent as a Decimal.
    ''' </summary>
    Public Sub Inserir(ByVal umPeso As clsPesos)
        Using Cmd As DbCommand = defaultDB.GetStoredProcCommand("Inserir_Peso")

            defaultDB.AddInParameter(Cmd, "Servico", DbType.String, If(String.IsNullOrEmpty(umPeso.Servico), DBNull.Value, umPeso.Servico))
            defaultDB.AddInParameter(Cmd, "Pacote", DbType.String, If(String.IsNullOrEmpty(umPeso.Pacote), DBNull.Value, umPeso.Pacote))
            defaultDB.AddInParameter(Cmd, "Peso", DbType.Decimal, umPeso.Peso)

            defaultDB.ExecuteNonQuery(Cmd)

        End Using
    End Sub

    ''' <summary>
    ''' Identifies the row by all three values, using the same DBNull rules as Inserir.
    ''' </summary>
    Public Sub Eliminar(ByVal Servico As String, ByVal Pacote As String, ByVal Peso As Decimal)

        Using Cmd As DbCommand = defaultDB.GetStoredProcCommand("Eliminar_Peso")

            defaultDB.AddInParameter(Cmd, "Servico", DbType.String, If(String.IsNullOrEmpty(Servico), DBNull.Value, Servico))
            defaultDB.AddInParameter(Cmd, "Pacote", DbType.String, If(String.IsNullOrEmpty(Pacote), DBNull.Value, Pacote))
            defaultDB.AddInParameter(Cmd, "Peso", DbType.Decimal, Peso)

            defaultDB.ExecuteNonQuery(Cmd)

        End Using

    End Sub

    ''' <summary>
    ''' Sends the same three values as Inserir; which row Alterar_Peso updates is decided inside the
    ''' procedure.
    ''' </summary>
    Public Sub Alterar(ByVal umPeso As clsPesos)

        Using Cmd As DbCommand = defaultDB.GetStoredProcCommand("Alterar_Peso")

            defaultDB.AddInParameter(Cmd, "Servico", DbType.String, If(String.IsNullOrEmpty(umPeso.Servico), DBNull.Value, umPeso.Servico))
            defaultDB.AddInParameter(Cmd, "Pacote", DbType.String, If(String.IsNullOrEmpty(umPeso.Pacote), DBNull.Value, umPeso.Pacote))
            defaultDB.AddInParameter(Cmd, "Peso", DbType.Decimal, umPeso.Peso)

            defaultDB.ExecuteNonQuery(Cmd)

        End Using

    End Sub

    ''' <summary>
    ''' Builds a new list on each call, and returns an empty list when ver_Pesos yields no rows.
    ''' </summary>
    Public Function Lista() As List(Of clsPesos)

        Dim ListaPesos As List(Of clsPesos) = New List(Of clsPesos)()

        Using DbReader As IDataReader = defaultDB.ExecuteReader("ver_Pesos")

            If (Not DbReader Is Nothing) Then
                Dim umPeso As clsPesos = Nothing

                While (DbReader.Read())
                    umPeso = New clsPesos()
                    umPeso.Servico = IIf(DbReader("Servico") Is DBNull.Value, Nothing, DbReader("Servico"))
                    umPeso.Pacote = IIf(DbReader("Pacote") Is DBNull.Value, Nothing, DbReader("Pacote"))
                    umPeso.Peso = IIf(DbReader("Peso") Is DBNull.Value, Nothing, DbReader("Peso"))

                    ListaPesos.Add(umPeso)
                End While
            End If

        End Using

        Return ListaPesos

    End Function

    ''' <summary>
    ''' Unlike Eliminar, Servico and Pacote go to ver_Peso without DBNull conversion, so an empty
    ''' string stays an empty string. The method reads one row at most and returns Nothing when
    ''' there is none.
    ''' </summary>
    Public Function Ficha(ByVal Servico As String, ByVal Pacote As String, ByVal Peso As Decimal) As clsPesos

        Dim umPeso As clsPesos = Nothing

        Using Cmd As DbCommand = defaultDB.GetStoredProcCommand("ver_Peso")

            defaultDB.AddInParameter(Cmd, "Servico", DbType.String, Servico)
            defaultDB.AddInParameter(Cmd, "Pacote", DbType.String, Pacote)
            defaultDB.AddInParameter(Cmd, "Peso", DbType.Decimal, Peso)

            Using DbReader As IDataReader = defaultDB.ExecuteReader(Cmd)

                If (Not DbReader Is Nothing) Then
                    If (DbReader.Read()) Then
                        umPeso = New clsPesos()
                        umPeso.Servico = IIf(DbReader("Servico") Is DBNull.Value, Nothing, DbReader("Servico"))
                        umPeso.Pacote = IIf(DbReader("Pacote") Is DBNull.Value, Nothing, DbReader("Pacote"))
                        umPeso.Peso = IIf(DbReader("Peso") Is DBNull.Value, Nothing, DbReader("Peso"))
                    End If
                End If

            End Using

        End Using

        Return umPeso

    End Function


End Class
