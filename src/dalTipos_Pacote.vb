' Wraps the stored procedures for rows holding a Pacote key, a Descricao and a Codigo_UPS.
' GetInstance hands out one shared object. Inserir and Alterar send all three fields, while
' Eliminar and Ficha send only the Pacote key. Reads come back either as typed objects from Lista
' or as a raw DataTable from Lista_2; both call the same ver_Tipos_Pacotes procedure, so they
' return the same rows in two shapes.
Imports Classes
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Linq

''' <summary>
''' Esta classe implementa o padrão de desenho [Singleton].
''' </summary>
Public Class dalTipos_Pacote : Inherits dalBase

    ''' <summary>
    ''' Guarda a instância da classe. (singleton)
    ''' </summary>
    Private Shared MinhaInstancia As dalTipos_Pacote

    ''' <summary>
    ''' Construtor por defeito. Para obter a instância partilhada utiliza-se o método estático <c>GetInstance()</c>.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Retorna a instância da classe.
    ''' </summary>
    ''' <returns>Retorna objecto da classe.</returns>
    Public Shared Function GetInstance() As dalTipos_Pacote
        ' On the first call a new object is stored in the shared field, and every later call
        ' returns that same object.
        If (MinhaInstancia Is Nothing) Then
            MinhaInstancia = New dalTipos_Pacote()
        End If
        Return MinhaInstancia
    End Function


    ''' <summary>
    ''' Insere umTipo_Pacote.
    ''' </summary>
    ''' <param name="umTipo_Pacote">Tipo_Pacote a inserir.</param>
    Public Sub Inserir(ByVal umTipo_Pacote As Classes.clsTipos_Pacote)
        Using comm As DbCommand = defaultDB.GetStoredProcCommand("Inserir_Tipos_Pacote")
            defaultDB.AddInParameter(comm, "Pacote", DbType.String, If(String.IsNullOrEmpty(umTipo_Pacote.Pacote), DBNull.Value, umTipo_Pacote.Pacote))
            defaultDB.AddInParameter(comm, "Descricao", DbType.String, If(String.IsNullOrEmpty(umTipo_Pacote.Descricao), DBNull.Value, umTipo_Pacote.Descricao))
            ' Each of the three fields goes through String.IsNullOrEmpty, so a Codigo_UPS of "" or
            ' Nothing reaches the procedure as DBNull.
            defaultDB.AddInParameter(comm, "Codigo_UPS", DbType.String, If(String.IsNullOrEmpty(umTipo_Pacote.Codigo_UPS), DBNull.Value, umTipo_Pacote.Codigo_UPS))
            defaultDB.ExecuteNonQuery(comm)
        End Using
    End Sub

    ''' <summary>
    ''' Elimina um Tipo_Pacote.
    ''' </summary>
    ''' <param name="Pacote">Pacote.</param>
    Public Sub Eliminar(ByVal Pacote As String)
        Using comm As DbCommand = defaultDB.GetStoredProcCommand("Eliminar_Tipos_Pacote")
            ' Unlike Inserir, the key is passed as given, so an empty Pacote is sent as a
            ' zero-length string, not as DBNull.
            defaultDB.AddInParameter(comm, "Pacote", DbType.String, Pacote)
            defaultDB.ExecuteNonQuery(comm)
        End Using
    End Sub

    ''' <summary>
    ''' Altera umTipo_Pacote.
    ''' </summary>
    ''' <param name="umTipo_Pacote">Tipo_Pacote a alterar.</param>
    Public Sub Alterar(ByVal umTipo_Pacote As Classes.clsTipos_Pacote)
        Using comm As DbCommand = defaultDB.GetStoredProcCommand("Alterar_Tipos_Pacote")
            defaultDB.AddInParameter(comm, "Pacote", DbType.String, If(String.IsNullOrEmpty(umTipo_Pacote.Pacote), DBNull.Value, umTipo_Pacote.Pacote))
            defaultDB.AddInParameter(comm, "Descricao", DbType.String, If(String.IsNullOrEmpty(umTipo_Pacote.Descricao), DBNull.Value, umTipo_Pacote.Descricao))
            ' All three parameters are sent on every call. A field left empty on umTipo_Pacote is
            ' sent as DBNull, not omitted.
            defaultDB.AddInParameter(comm, "Codigo_UPS", DbType.String, If(String.IsNullOrEmpty(umTipo_Pacote.Codigo_UPS), DBNull.Value, umTipo_Pacote.Codigo_UPS))
            defaultDB.ExecuteNonQuery(comm)
        End Using
    End Sub

    ''' <summary>
    ''' Retorna uma colecção de objectos clsTipos_Pacote.
    ''' </summary>
    ''' <returns>Lista de objectos.</returns>
    Public Function Lista() As List(Of Classes.clsTipos_Pacote)
        ' The list is created before the query, so an empty result or a Nothing reader still
        ' returns an empty list, never Nothing.
        Dim ListaResult As New List(Of Classes.clsTipos_Pacote)
        Dim umTipo_Pacote As Classes.clsTipos_Pacote

        Using IDR As IDataReader = defaultDB.ExecuteReader("ver_Tipos_Pacotes")
            If (IDR IsNot Nothing) Then
                ' One clsTipos_Pacote is created per row. DBNull columns become Nothing through
                ' IIf, which evaluates both branches, so each column is read twice.
                Do While IDR.Read()
                    umTipo_Pacote = New Classes.clsTipos_Pacote
                    umTipo_Pacote.Pacote = IIf(IDR("Pacote") Is DBNull.Value, Nothing, IDR("Pacote"))
                    umTipo_Pacote.Descricao = IIf(IDR("Descricao") Is DBNull.Value, Nothing, IDR("Descricao"))
                    umTipo_Pacote.Codigo_UPS = IIf(IDR("Codigo_UPS") Is DBNull.Value, Nothing, IDR("Codigo_UPS"))

                    ListaResult.Add(umTipo_Pacote)
                Loop
            End If
        End Using

        Return ListaResult
    End Function

    ''' <summary>
    ''' Retorna uma datatable com uma colecção de objectos clsTipo_Pacote.
    ''' </summary>
    ''' <returns>Lista de objectos</returns>
    Public Function Lista_2() As DataTable
        Dim dt_ListaResult As DataTable = Nothing

        Using comm As DbCommand = defaultDB.GetStoredProcCommand("ver_Tipos_Pacotes")
            Using DS As DataSet = defaultDB.ExecuteDataSet(comm)
                ' Returns Nothing when no DataSet or no result table comes back. Otherwise only
                ' the first table is returned.
                If (Not DS Is Nothing AndAlso DS.Tables.Count > 0) Then
                    dt_ListaResult = DS.Tables(0)
                End If
            End Using
        End Using

        Return dt_ListaResult
    End Function


    ''' <summary>
    ''' Retorna um objecto.
    ''' </summary>
    ''' <param name="Pacote">Pacote.</param>
    Public Function Ficha(ByVal Pacote As String) As Classes.clsTipos_Pacote
        Dim umTipo_Pacote As Classes.clsTipos_Pacote = Nothing

        ' Ficha calls ver_Tipo_Pacote with a Pacote parameter, separate from the parameterless
        ' ver_Tipos_Pacotes used by both list methods.
        Using comm As DbCommand = defaultDB.GetStoredProcCommand("ver_Tipo_Pacote")
            defaultDB.AddInParameter(comm, "Pacote", DbType.String, Pacote)

            Using IDR As IDataReader = defaultDB.ExecuteReader(comm)
                If (Not IDR Is Nothing) Then
                    ' Only the first row is used. If the Pacote key matches nothing, umTipo_Pacote
                    ' stays Nothing and that is what the method returns.
                    If IDR.Read Then
                        umTipo_Pacote = New Classes.clsTipos_Pacote
                        umTipo_Pacote.Pacote = IIf(IDR("Pacote") Is DBNull.Value, Nothing, IDR("Pacote"))
                        umTipo_Pacote.Descricao = IIf(IDR("Descricao") Is DBNull.Value, Nothing, IDR("Descricao"))
                        umTipo_Pacote.Codigo_UPS = IIf(IDR("Codigo_UPS") Is DBNull.Value, Nothing, IDR("Codigo_UPS"))
                    End If
                End If
            End Using
        End Using

        Return umTipo_Pacote
    End Function

End Class
