' Reads and writes Estado records through stored procedures, each call building its own command or
' connection and releasing it in a Using block before returning. Inserir, Alterar and Eliminar
' send a single Estado string and return nothing. Lista, ListaPDAs and Ficha read rows from a data
' reader into clsEstados objects, turning DBNull into Nothing. ListaIncidencias and
' ListaEstadosInternos instead fill a DataTable over a SqlConnection built from DALConn.StringCnn
' and hand it to getLista for conversion. Callers reach the class through the one shared instance
' that GetInstance returns.
Imports Classes
Imports System.Data.SqlClient
Public Class dalEstados
    Inherits dalBase

#Region "Singleton"

    ''' <summary>
    ''' Holds the single instance created by GetInstance; it stays Nothing until the first call.
    ''' </summary>
    Private Shared MinhaInstancia As dalEstados

    ''' <summary>
    ''' Creates the instance on the first call and returns that same object on every later call.
    ''' </summary>
    Public Shared Function GetInstance() As dalEstados
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New dalEstados
        End If

        Return MinhaInstancia

    End Function

    Public Sub Inserir(ByVal umEstado As clsEstados)
        Using objInserir As System.Data.Common.DbCommand = defaultDB.GetStoredProcCommand("Inserir_Estado")
            ' An empty or Nothing Estado is sent as DBNull.Value, so the procedure receives SQL
            ' NULL rather than an empty string; for example "" arrives as NULL.
            defaultDB.AddInParameter(objInserir, "Estado", DbType.String, If(String.IsNullOrEmpty(umEstado.Estado), DBNull.Value, umEstado.Estado))

            defaultDB.ExecuteNonQuery(objInserir)
        End Using
    End Sub

    Public Sub Eliminar(ByVal Estado As String)
        Using objEliminar As System.Data.Common.DbCommand = defaultDB.GetStoredProcCommand("Eliminar_Estado")
            ' Unlike in Inserir and Alterar, the value is passed as given, with no empty-to-NULL
            ' conversion.
            defaultDB.AddInParameter(objEliminar, "Estado", DbType.String, Estado)

            defaultDB.ExecuteNonQuery(objEliminar)
        End Using
    End Sub

    Public Sub Alterar(ByVal umEstado As clsEstados)
        Using objAlterar As System.Data.Common.DbCommand = defaultDB.GetStoredProcCommand("Alterar_Estado")
            defaultDB.AddInParameter(objAlterar, "Estado", DbType.String, If(String.IsNullOrEmpty(umEstado.Estado), DBNull.Value, umEstado.Estado))

            defaultDB.ExecuteNonQuery(objAlterar)
        End Using
    End Sub

    Public Function Lista() As List(Of clsEstados)
        Dim retorno As New List(Of clsEstados)
        ' Runs the procedure by name with no parameters; if it yields no rows the loop never runs
        ' and an empty list, not Nothing, is returned.
        Using objLista As IDataReader = defaultDB.ExecuteReader("ver_Estados")
            If objLista IsNot Nothing Then
                Dim umEstado As clsEstados
                While objLista.Read()
                    umEstado = New clsEstados
                    ' IIf evaluates both branches, so the column is read twice; a DBNull column
                    ' becomes Nothing on the object.
                    umEstado.Estado = IIf(objLista!Estado Is DBNull.Value, Nothing, objLista!Estado)
                    retorno.Add(umEstado)
                End While
            End If
        End Using
        Return retorno
    End Function

    ''' <summary>
    ''' Same row mapping as Lista, but over the ver_Estados_PDAs procedure.
    ''' </summary>
    Public Function ListaPDAs() As List(Of clsEstados)
        Dim retorno As New List(Of clsEstados)
        Using objLista As IDataReader = defaultDB.ExecuteReader("ver_Estados_PDAs")
            If objLista IsNot Nothing Then
                Dim umEstado As clsEstados
                While objLista.Read()
                    umEstado = New clsEstados
                    umEstado.Estado = IIf(objLista!Estado Is DBNull.Value, Nothing, objLista!Estado)
                    retorno.Add(umEstado)
                End While
            End If
        End Using
        Return retorno
    End Function

    Public Function Ficha(ByVal Estado As String) As clsEstados
        Dim umEstado As clsEstados = Nothing
        Using objFicha As System.Data.Common.DbCommand = defaultDB.GetStoredProcCommand("ver_Estado")
            defaultDB.AddInParameter(objFicha, "Estado", DbType.String, Estado)

            Using objLeitor As IDataReader = defaultDB.ExecuteReader(objFicha)
                If objLeitor IsNot Nothing Then
                    ' Only the first row is read and any further rows are ignored; with no row the
                    ' method returns Nothing, so callers must check for it.
                    If objLeitor.Read() Then
                        umEstado = New clsEstados
                        umEstado.Estado = IIf(objLeitor!Estado Is DBNull.Value, Nothing, objLeitor!Estado)
                    End If
                End If
            End Using
        End Using
        Return umEstado
    End Function

    Public Function ListaIncidencias(ByVal Tipo As TiposIncidencia) As List(Of Incidencia)
        Using tabelaIncidencias As New DataTable
            Using connection As New SqlConnection(DALConn.StringCnn)
                connection.Open()
                Using adapter As New SqlDataAdapter("verIncidencias", connection)
                    adapter.SelectCommand.CommandType = CommandType.StoredProcedure
                    ' Any Tipo other than TiposIncidencia.Produto is sent as "R"; for example
                    ' Produto gives @Tipo = "P".
                    adapter.SelectCommand.Parameters.AddWithValue("@Tipo", If(Tipo = TiposIncidencia.Produto, "P", "R"))
                    adapter.Fill(tabelaIncidencias)
                    connection.Close()
                End Using
            End Using
            ' getLista runs before the Using block ends, so the table has not yet been disposed
            ' while it is converted.
            Return getLista(Of Incidencia)(tabelaIncidencias, "")
        End Using
    End Function


    Public Function ListaEstadosInternos() As List(Of clsEstados)
        Using tabelaEstados As New DataTable
            Using connection As New SqlConnection(DALConn.StringCnn)
                Using adapter As New SqlDataAdapter("VerEstadosInternos", connection)
                    adapter.SelectCommand.CommandType = CommandType.StoredProcedure
                    ' Fill opens the closed connection itself and closes it again afterwards, so
                    ' no explicit Open is needed here.
                    adapter.Fill(tabelaEstados)
                End Using
            End Using
            Return getLista(Of clsEstados)(tabelaEstados, "")
        End Using
    End Function

#End Region

End Class
