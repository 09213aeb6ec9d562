Imports Classes
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient

''' <summary>
''' Esta classe implementa o padrão de desenho [Singleton].
''' </summary>
Public Class dalServico_Pacotes : Inherits dalBase

    ''' <summary>
    ''' Guarda a instância da classe. (singleton)
    ''' </summary>
    Private Shared MinhaInstancia As dalServico_Pacotes

    ''' <summary>
    ''' Construtor por defeito. Para obter a instância partilhada utiliza-se o método estático <c>GetInstance()</c>.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Retorna a instância da classe.
    ''' </summary>
    ''' <returns>Retorna objecto da classe.</returns>
    Public Shared Function GetInstance() As dalServico_Pacotes
        ' Created on the first call only. Every later call returns that same object, but the
        ' public constructor still allows separate instances.
        If (MinhaInstancia Is Nothing) Then
            MinhaInstancia = New dalServico_Pacotes()
        End If
        Return MinhaInstancia
    End Function


    ''' <summary>
    ''' Insere umServico_Pacote.
    ''' </summary>
    ''' <param name="umServico_Pacote">Servico_Pacote a inserir.</param>
    Public Sub Inserir(ByVal umServico_Pacote As Classes.clsServico_Pacotes)
        Using comm As DbCommand = defaultDB.GetStoredProcCommand("Inserir_Servico_Pacote")
            ' Both Nothing and "" are sent as DBNull, so the procedure never receives an empty
            ' string for either column.
            defaultDB.AddInParameter(comm, "Servico", DbType.String, If(String.IsNullOrEmpty(umServico_Pacote.Servico), DBNull.Value, umServico_Pacote.Servico))
            defaultDB.AddInParameter(comm, "Pacotes", DbType.String, If(String.IsNullOrEmpty(umServico_Pacote.Pacotes), DBNull.Value, umServico_Pacote.Pacotes))
            defaultDB.ExecuteNonQuery(comm)
        End Using
    End Sub

    ''' <summary>
    ''' Elimina um Servico_Pacote.
    ''' </summary>
    ''' <param name="Servico">Servico.</param>
    Public Sub Eliminar(ByVal Servico As String, ByVal Pacotes As String)
        Using comm As DbCommand = defaultDB.GetStoredProcCommand("Eliminar_Servico_Pacote")
            ' Unlike Inserir and Alterar, the values go through unchanged, so an empty string
            ' stays an empty string instead of becoming DBNull.
            defaultDB.AddInParameter(comm, "Servico", DbType.String, Servico)
            defaultDB.AddInParameter(comm, "Pacotes", DbType.String, Pacotes)
            defaultDB.ExecuteNonQuery(comm)
        End Using
    End Sub

    ''' <summary>
    ''' Altera umServico_Pacote.
    ''' </summary>
    ''' <param name="umServico_Pacote">Servico_Pacote a alterar.</param>
    Public Sub Alterar(ByVal umServico_Pacote As Classes.clsServico_Pacotes)
        Using comm As DbCommand = defaultDB.GetStoredProcCommand("Alterar_Servico_Pacote")
            ' Same rule as Inserir: an empty or missing value is sent as DBNull.
            defaultDB.AddInParameter(comm, "Servico", DbType.String, If(String.IsNullOrEmpty(umServico_Pacote.Servico), DBNull.Value, umServico_Pacote.Servico))
            defaultDB.AddInParameter(comm, "Pacotes", DbType.String, If(String.IsNullOrEmpty(umServico_Pacote.Pacotes), DBNull.Value, umServico_Pacote.Pacotes))
            defaultDB.ExecuteNonQuery(comm)
        End Using
    End Sub

    ''' <summary>
    ''' Retorna uma colecção de objectos clsServico_Pacotes.
    ''' </summary>
    ''' <returns>Lista de objectos.</returns>
    Public Function Lista() As List(Of Classes.clsServico_Pacotes)
        Dim ListaResult As New List(Of Classes.clsServico_Pacotes)
        Dim umServico_Pacote As Classes.clsServico_Pacotes

        ' A result with no rows gives an empty list, never Nothing.
        Using IDR As IDataReader = defaultDB.ExecuteReader("ver_Servico_Pacotes")
            If (IDR IsNot Nothing) Then
                Do While IDR.Read()
                    umServico_Pacote = New Classes.clsServico_Pacotes
                    ' DBNull columns become Nothing. IIf returns Object, so the assignment relies
                    ' on implicit conversion to the property type.
                    umServico_Pacote.Servico = IIf(IDR("Servico") Is DBNull.Value, Nothing, IDR("Servico"))
                    umServico_Pacote.Pacotes = IIf(IDR("Pacotes") Is DBNull.Value, Nothing, IDR("Pacotes"))

                    ListaResult.Add(umServico_Pacote)
                Loop
            End If
        End Using

        Return ListaResult
    End Function

    ''' <summary>
    ''' Retorna uma colecção de objectos clsServico_Pacotes completa.
    ''' </summary>
    ''' <returns>Lista de objectos.</returns>
    Public Function ListaCompleta(ByVal servico As String) As List(Of Classes.clsServico_Pacotes)
        ' Fetch the data into a datatable and utilize the getList<> generic function with a filter
        ' Obter os dados numa datatable e utilizar a função getLista com um filtro
        Using dt As New DataTable
            ' This method opens its own SqlConnection from StringCnn rather than going through
            ' defaultDB.
            Using cnn As New SqlConnection(StringCnn)
                ' Because the connection is opened explicitly, Fill leaves it open, and the Using
                ' block closes it before the rows are mapped.
                cnn.Open()
                Using da As New SqlDataAdapter("ver_Servico_Pacotes_Completo", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Servico", servico)
                    da.Fill(dt)
                End Using
            End Using
            ' The DataTable is already disconnected here, so the mapping needs no open connection.
            Return getLista(Of Classes.clsServico_Pacotes)(dt, "")
        End Using
    End Function

    ''' <summary>
    ''' Retorna um objecto.
    ''' </summary>
    ''' <param name="Servico">Servico.</param>
    Public Function Ficha(ByVal Servico As String, ByVal Pacotes As String) As Classes.clsServico_Pacotes
        Dim umServico_Pacote As Classes.clsServico_Pacotes = Nothing

        Using comm As DbCommand = defaultDB.GetStoredProcCommand("ver_Servico_Pacote")
            defaultDB.AddInParameter(comm, "Servico", DbType.String, Servico)
            defaultDB.AddInParameter(comm, "Pacotes", DbType.String, Pacotes)

            Using IDR As IDataReader = defaultDB.ExecuteReader(comm)
                If (Not IDR Is Nothing) Then
                    ' Only the first row is read and any further rows are ignored. Nothing is
                    ' returned when no row comes back.
                    If IDR.Read Then
                        umServico_Pacote = New Classes.clsServico_Pacotes
                        umServico_Pacote.Servico = IIf(IDR("Servico") Is DBNull.Value, Nothing, IDR("Servico"))
                        umServico_Pacote.Pacotes = IIf(IDR("Pacotes") Is DBNull.Value, Nothing, IDR("Pacotes"))
                    End If
                End If
            End Using
        End Using

        Return umServico_Pacote
    End Function

End Class
