Imports Classes
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Linq

''' <summary>
''' Esta classe implementa o padrão de desenho [Singleton].
''' </summary>
Public Class dalTipo_Servico : Inherits dalBase

    ''' <summary>
    ''' Guarda a instância da classe. (singleton)
    ''' </summary>
    Private Shared MinhaInstancia As dalTipo_Servico

    ''' <summary>
    ''' Construtor por defeito. Para obter a instância partilhada utiliza-se o método estático <c>GetInstance()</c>.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Retorna a instância da classe.
    ''' </summary>
    ''' <returns>Retorna objecto da classe.</returns>
    Public Shared Function GetInstance() As dalTipo_Servico
        ' Created on the first call only. Every later call returns that same object.
        If (MinhaInstancia Is Nothing) Then
            MinhaInstancia = New dalTipo_Servico()
        End If
        Return MinhaInstancia
    End Function


    ''' <summary>
    ''' Insere umTipo_Servico.
    ''' </summary>
    ''' <param name="umTipo_Servico">Tipo_Servico a inserir.</param>
    Public Sub Inserir(ByVal umTipo_Servico As Classes.clsTipo_Servico)
        Using comm As DbCommand = defaultDB.GetStoredProcCommand("Inserir_Tipo_Servico")
            ' Both Nothing and "" are sent as DBNull, so the procedure never receives an empty
            ' string.
            defaultDB.AddInParameter(comm, "Tipo", DbType.String, If(String.IsNullOrEmpty(umTipo_Servico.Tipo), DBNull.Value, umTipo_Servico.Tipo))
            defaultDB.AddInParameter(comm, "Descricao", DbType.String, If(String.IsNullOrEmpty(umTipo_Servico.Descricao), DBNull.Value, umTipo_Servico.Descricao))
            defaultDB.ExecuteNonQuery(comm)
        End Using
    End Sub

    ''' <summary>
    ''' Elimina um Tipo_Servico.
    ''' </summary>
    ''' <param name="Tipo">Tipo.</param>
    Public Sub Eliminar(ByVal Tipo As Char)
        ' The key arrives as a single Char, so only a one-character Tipo can be deleted here, and
        ' it can never be empty.
        Using comm As DbCommand = defaultDB.GetStoredProcCommand("Eliminar_Tipo_Servico")
            defaultDB.AddInParameter(comm, "Tipo", DbType.String, Tipo)
            defaultDB.ExecuteNonQuery(comm)
        End Using
    End Sub

    ''' <summary>
    ''' Altera umTipo_Servico.
    ''' </summary>
    ''' <param name="umTipo_Servico">Tipo_Servico a alterar.</param>
    Public Sub Alterar(ByVal umTipo_Servico As Classes.clsTipo_Servico)
        Using comm As DbCommand = defaultDB.GetStoredProcCommand("Alterar_Tipo_Servico")
            ' Same rule as Inserir: an empty or missing value is sent as DBNull.
            defaultDB.AddInParameter(comm, "Tipo", DbType.String, If(String.IsNullOrEmpty(umTipo_Servico.Tipo), DBNull.Value, umTipo_Servico.Tipo))
            defaultDB.AddInParameter(comm, "Descricao", DbType.String, If(String.IsNullOrEmpty(umTipo_Servico.Descricao), DBNull.Value, umTipo_Servico.Descricao))
            defaultDB.ExecuteNonQuery(comm)
        End Using
    End Sub

    ''' <summary>
    ''' Retorna uma colecção de objectos clsTipo_Servico.
    ''' </summary>
    ''' <returns>Lista de objectos.</returns>
    Public Function Lista() As List(Of Classes.clsTipo_Servico)
        Dim ListaResult As New List(Of Classes.clsTipo_Servico)
        Dim umTipo_Servico As Classes.clsTipo_Servico

        ' Lista_2 calls the same procedure. A result with no rows gives an empty list, never
        ' Nothing.
        Using IDR As IDataReader = defaultDB.ExecuteReader("ver_Tipos_Servico")
            If (IDR IsNot Nothing) Then
                Do While IDR.Read()
                    umTipo_Servico = New Classes.clsTipo_Servico
                    ' DBNull columns become Nothing. IIf returns Object, so the value is converted
                    ' implicitly to the property type.
                    umTipo_Servico.Tipo = IIf(IDR("Tipo") Is DBNull.Value, Nothing, IDR("Tipo"))
                    umTipo_Servico.Descricao = IIf(IDR("Descricao") Is DBNull.Value, Nothing, IDR("Descricao"))

                    ListaResult.Add(umTipo_Servico)
                Loop
            End If
        End Using

        Return ListaResult
    End Function

    ''' <summary>
    ''' Retorna uma datatable com uma colecção de objectos clsTipo_Servico.
    ''' </summary>
    ''' <returns>Lista de objectos</returns>
    Public Function Lista_2() As DataTable
        Dim dt_ListaResult As DataTable = Nothing

        Using comm As DbCommand = defaultDB.GetStoredProcCommand("ver_Tipos_Servico")
            Using DS As DataSet = defaultDB.ExecuteDataSet(comm)
                ' The result is Nothing when there is no DataSet or no table. Only the first table
                ' is returned.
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
    ''' <param name="Tipo">Tipo.</param>
    Public Function Ficha(ByVal Tipo As Char) As Classes.clsTipo_Servico
        Dim umTipo_Servico As Classes.clsTipo_Servico = Nothing

        Using comm As DbCommand = defaultDB.GetStoredProcCommand("ver_Tipo_Servico")
            ' The Char is sent with DbType.String, so the procedure receives a one-character
            ' string.
            defaultDB.AddInParameter(comm, "Tipo", DbType.String, Tipo)

            Using IDR As IDataReader = defaultDB.ExecuteReader(comm)
                If (Not IDR Is Nothing) Then
                    ' Only the first row is read. Nothing is returned when no row matches.
                    If IDR.Read Then
                        umTipo_Servico = New Classes.clsTipo_Servico
                        umTipo_Servico.Tipo = IIf(IDR("Tipo") Is DBNull.Value, Nothing, IDR("Tipo"))
                        umTipo_Servico.Descricao = IIf(IDR("Descricao") Is DBNull.Value, Nothing, IDR("Descricao"))
                    End If
                End If
            End Using
        End Using

        Return umTipo_Servico
    End Function

End Class
