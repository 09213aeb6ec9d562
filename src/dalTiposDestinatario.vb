' Wraps stored procedures for rows that hold a single-character TipoDestinatario key and a
' Descricao text. Callers take the shared object from GetInstance. Inserir and Alterar then send a
' whole clsTiposDestinatario, Eliminar and Ficha send only the key, and Lista reads every row.
' Each method builds one command on defaultDB, inherited from dalBase, runs it and disposes it
' inside a Using block, so no command or reader outlives the call.
Imports Classes
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient

''' <summary>
''' Esta classe implementa o padrão de desenho [Singleton].
''' </summary>
Public Class dalTiposDestinatario : Inherits dalBase

    ''' <summary>
    ''' Guarda a instância da classe. (singleton)
    ''' </summary>
    Private Shared MinhaInstancia As dalTiposDestinatario

    ''' <summary>
    ''' Construtor por defeito. Para obter a instância partilhada utiliza-se o método estático <c>GetInstance()</c>.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Retorna a instância da classe.
    ''' </summary>
    ''' <returns>Retorna objecto da classe.</returns>
    Public Shared Function GetInstance() As dalTiposDestinatario
        ' The instance is created on the first call and the same one is returned afterwards.
        ' Because New is public, code can still build separate instances that share nothing with
        ' this one.
        If (MinhaInstancia Is Nothing) Then
            MinhaInstancia = New dalTiposDestinatario()
        End If
        Return MinhaInstancia
    End Function


    ''' <summary>
    ''' Insere umTiposDestinatario.
    ''' </summary>
    ''' <param name="umTiposDestinatario">TiposDestinatario a inserir.</param>
    Public Sub Inserir(ByVal umTiposDestinatario As Classes.clsTiposDestinatario)
        Using comm As DbCommand = defaultDB.GetStoredProcCommand("Inserir_TiposDestinatario")
            ' String.IsNullOrEmpty turns both Nothing and "" into DBNull, so an empty Descricao is
            ' sent as NULL rather than as a zero-length string.
            defaultDB.AddInParameter(comm, "TipoDestinatario", DbType.String, If(String.IsNullOrEmpty(umTiposDestinatario.TipoDestinatario), DBNull.Value, umTiposDestinatario.TipoDestinatario))
            defaultDB.AddInParameter(comm, "Descricao", DbType.String, If(String.IsNullOrEmpty(umTiposDestinatario.Descricao), DBNull.Value, umTiposDestinatario.Descricao))
            defaultDB.ExecuteNonQuery(comm)
        End Using
    End Sub

    ''' <summary>
    ''' Elimina um TiposDestinatario.
    ''' </summary>
    ''' <param name="TipoDestinatario">TipoDestinatario.</param>
    Public Sub Eliminar(ByVal TipoDestinatario As Char)
        Using comm As DbCommand = defaultDB.GetStoredProcCommand("Eliminar_TiposDestinatario")
            ' The Char key goes straight into a DbType.String parameter with no empty check, so a
            ' key of 'A' is sent as the one-character string "A".
            defaultDB.AddInParameter(comm, "TipoDestinatario", DbType.String, TipoDestinatario)
            defaultDB.ExecuteNonQuery(comm)
        End Using
    End Sub

    ''' <summary>
    ''' Altera umTiposDestinatario.
    ''' </summary>
    ''' <param name="umTiposDestinatario">TiposDestinatario a alterar.</param>
    Public Sub Alterar(ByVal umTiposDestinatario As Classes.clsTiposDestinatario)
        Using comm As DbCommand = defaultDB.GetStoredProcCommand("Alterar_TiposDestinatario")
            defaultDB.AddInParameter(comm, "TipoDestinatario", DbType.String, If(String.IsNullOrEmpty(umTiposDestinatario.TipoDestinatario), DBNull.Value, umTiposDestinatario.TipoDestinatario))
            defaultDB.AddInParameter(comm, "Descricao", DbType.String, If(String.IsNullOrEmpty(umTiposDestinatario.Descricao), DBNull.Value, umTiposDestinatario.Descricao))
            ' Alterar applies the same empty-to-DBNull mapping as Inserir, so setting Descricao to
            ' "" before the call sends NULL for that column.
            defaultDB.ExecuteNonQuery(comm)
        End Using
    End Sub

    ''' <summary>
    ''' Retorna uma colecção de objectos clsTiposDestinatario.
    ''' </summary>
    ''' <returns>Lista de objectos.</returns>
    Public Function Lista() As List(Of Classes.clsTiposDestinatario)
        Dim ListaResult As New List(Of Classes.clsTiposDestinatario)
        Dim umTiposDestinatario As Classes.clsTiposDestinatario

        Using IDR As IDataReader = defaultDB.ExecuteReader("ver_TiposDestinatario")
            ' When the reader is Nothing or has no rows, the loop is skipped and an empty list is
            ' returned, not Nothing.
            If (IDR IsNot Nothing) Then
                Do While IDR.Read()
                    umTiposDestinatario = New Classes.clsTiposDestinatario
                    ' IIf evaluates both branches and yields Object, so the column is read twice
                    ' and the value is assigned through late binding. A NULL column becomes
                    ' Nothing on the object.
                    umTiposDestinatario.TipoDestinatario = IIf(IDR("TipoDestinatario") Is DBNull.Value, Nothing, IDR("TipoDestinatario"))
                    umTiposDestinatario.Descricao = IIf(IDR("Descricao") Is DBNull.Value, Nothing, IDR("Descricao"))

                    ListaResult.Add(umTiposDestinatario)
                Loop
            End If
        End Using

        Return ListaResult
    End Function


    ''' <summary>
    ''' Retorna um objecto.
    ''' </summary>
    ''' <param name="TipoDestinatario">TipoDestinatario.</param>
    Public Function Ficha(ByVal TipoDestinatario As Char) As Classes.clsTiposDestinatario
        Dim umTiposDestinatario As Classes.clsTiposDestinatario = Nothing

        Using comm As DbCommand = defaultDB.GetStoredProcCommand("ver_TiposDestinatario")
            defaultDB.AddInParameter(comm, "TipoDestinatario", DbType.String, TipoDestinatario)

            Using IDR As IDataReader = defaultDB.ExecuteReader(comm)
                If (Not IDR Is Nothing) Then
                    ' Only the first row is read. When no row matches, umTiposDestinatario stays
                    ' Nothing, and callers must check for that.
                    If IDR.Read Then
                        umTiposDestinatario = New Classes.clsTiposDestinatario
                        umTiposDestinatario.TipoDestinatario = IIf(IDR("TipoDestinatario") Is DBNull.Value, Nothing, IDR("TipoDestinatario"))
                        umTiposDestinatario.Descricao = IIf(IDR("Descricao") Is DBNull.Value, Nothing, IDR("Descricao"))
                    End If
                End If
            End Using
        End Using

        Return umTiposDestinatario
    End Function

End Class
