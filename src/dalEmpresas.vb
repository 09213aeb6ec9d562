' Reads and writes company records through stored procedures, returning clsEmpresas objects or
' two-value clsSimples pairs. GetInstance hands out one shared instance. Most methods go through
' DALConn.defaultDB. ListaAtivas and getEmpresaServicosSeguimento instead open their own
' SqlConnection from DALConn.StringCnn and fill a DataSet or DataTable rather than streaming a
' reader.
Imports System.Data.SqlClient
Imports Classes

Public Class dalEmpresas
    Inherits DAL.dalBase

    ''' <summary>
    ''' Shared instance, created lazily by GetInstance.
    ''' </summary>
    Private Shared MinhaInstancia As dalEmpresas

    Public Shared Function GetInstance() As dalEmpresas
        If (MinhaInstancia Is Nothing) Then
            MinhaInstancia = New dalEmpresas()
        End If
        Return MinhaInstancia
    End Function

    ''' <summary>
    ''' An empty Empresa or Nome is sent as DBNull, so blanks are stored as nulls; Ativo is not sent
    ''' here.
    ''' </summary>
    Public Sub Inserir(ByVal umEmpresa As clsEmpresas)
        Using cmd = DALConn.defaultDB.GetStoredProcCommand("Inserir_Empresa")
            DALConn.defaultDB.AddInParameter(cmd, "Empresa", DbType.String, If(String.IsNullOrEmpty(umEmpresa.Empresa), System.DBNull.Value, umEmpresa.Empresa))
            DALConn.defaultDB.AddInParameter(cmd, "Nome", DbType.String, If(String.IsNullOrEmpty(umEmpresa.Nome), System.DBNull.Value, umEmpresa.Nome))
            DALConn.defaultDB.ExecuteNonQuery(cmd)
        End Using
    End Sub

    ''' <summary>
    ''' Deletes by the Empresa key alone, passing the value as given without the blank-to-DBNull
    ''' conversion.
    ''' </summary>
    Public Sub Eliminar(Empresa As String)
        Using cmd = DALConn.defaultDB.GetStoredProcCommand("Eliminar_Empresa")
            DALConn.defaultDB.AddInParameter(cmd, "Empresa", DbType.String, Empresa)
            DALConn.defaultDB.ExecuteNonQuery(cmd)
        End Using
    End Sub

    ''' <summary>
    ''' Same parameters and blank handling as Inserir, so Ativo cannot be changed through this
    ''' method.
    ''' </summary>
    Public Sub Alterar(ByVal umEmpresa As clsEmpresas)
        Using cmd = DALConn.defaultDB.GetStoredProcCommand("Alterar_Empresa")
            DALConn.defaultDB.AddInParameter(cmd, "Empresa", DbType.String, If(String.IsNullOrEmpty(umEmpresa.Empresa), System.DBNull.Value, umEmpresa.Empresa))
            DALConn.defaultDB.AddInParameter(cmd, "Nome", DbType.String, If(String.IsNullOrEmpty(umEmpresa.Nome), System.DBNull.Value, umEmpresa.Nome))
            DALConn.defaultDB.ExecuteNonQuery(cmd)
        End Using
    End Sub

    ''' <summary>
    ''' Maps every row from ver_Empresas, including Ativo; with no rows the result is an empty list.
    ''' </summary>
    Public Function Lista() As List(Of clsEmpresas)
        Dim listaEmpresas As New List(Of clsEmpresas)
        Using dr As IDataReader = DALConn.defaultDB.ExecuteReader("ver_Empresas")
            If dr IsNot Nothing Then
                Dim umEmpresa As clsEmpresas
                While dr.Read
                    umEmpresa = New clsEmpresas
                    With umEmpresa
                        .Empresa = IIf(dr("Empresa") Is DBNull.Value, Nothing, dr("Empresa"))
                        .Nome = IIf(dr("Nome") Is DBNull.Value, Nothing, dr("Nome"))
                        .Ativo = IIf(dr("Ativo") Is DBNull.Value, Nothing, dr("Ativo"))
                    End With
                    listaEmpresas.Add(umEmpresa)
                End While
            End If
        End Using
        Return listaEmpresas
    End Function

    ''' <summary>
    ''' Converts the first table with DALConn.getLista rather than mapping by hand, so which
    ''' properties get filled depends on that helper and on the procedure's columns.
    ''' </summary>
    Public Function ListaAtivas() As List(Of clsEmpresas)
        Dim lista As List(Of clsEmpresas) = Nothing

        Using ds As New DataSet
            Using cnn = New SqlClient.SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using sda = New SqlDataAdapter("ver_Empresas_Seguimento", cnn)
                    sda.SelectCommand.CommandType = CommandType.StoredProcedure
                    sda.Fill(ds)
                End Using
                cnn.Close()
            End Using

            If ds IsNot Nothing Then
                lista = DALConn.getLista(Of clsEmpresas)(ds.Tables(0), "")
            End If
        End Using
        Return lista
    End Function

    ''' <summary>
    ''' Same hand mapping as Lista, but over ver_Empresas_Ativas.
    ''' </summary>
    Public Function ListaEmpresasAtivas() As List(Of clsEmpresas)
        Dim lista As New List(Of clsEmpresas)
        Using dr As IDataReader = DALConn.defaultDB.ExecuteReader("ver_Empresas_Ativas")
            If dr IsNot Nothing Then
                Dim umEmpresa As clsEmpresas
                While dr.Read
                    umEmpresa = New clsEmpresas
                    With umEmpresa
                        .Empresa = IIf(dr("Empresa") Is DBNull.Value, Nothing, dr("Empresa"))
                        .Nome = IIf(dr("Nome") Is DBNull.Value, Nothing, dr("Nome"))
                        .Ativo = IIf(dr("Ativo") Is DBNull.Value, Nothing, dr("Ativo"))
                    End With
                    lista.Add(umEmpresa)
                End While
            End If
        End Using
        Return lista
    End Function


    ''' <summary>
    ''' Returns the first matching company, or Nothing when there is none; only Empresa and Nome are
    ''' read, so Ativo keeps the default of a new clsEmpresas.
    ''' </summary>
    Public Function Ficha(Empresa As String) As clsEmpresas
        Dim umEmpresa As clsEmpresas = Nothing
        Using cmd = DALConn.defaultDB.GetStoredProcCommand("ver_Empresa")
            DALConn.defaultDB.AddInParameter(cmd, "Empresa", DbType.String, Empresa)
            Using dr As IDataReader = DALConn.defaultDB.ExecuteReader(cmd)
                If dr IsNot Nothing AndAlso dr.Read Then
                    umEmpresa = New clsEmpresas()
                    With umEmpresa
                        .Empresa = IIf(dr("Empresa") Is DBNull.Value, Nothing, dr("Empresa"))
                        .Nome = IIf(dr("Nome") Is DBNull.Value, Nothing, dr("Nome"))
                    End With
                End If
            End Using
        End Using
        Return umEmpresa
    End Function

    Public Function getEmpresaServicosSeguimento(Empresa As String) As List(Of clsSimples)
        Dim lista As New List(Of clsSimples)
        Using dt As New DataTable
            Using cnn = New SqlClient.SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using da = New SqlDataAdapter("ver_Empresa_Servicos_Seguimento", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    ' Unlike the other methods, Empresa goes through DALConn.NullValueDB before it
                    ' becomes @Empresa.
                    da.SelectCommand.Parameters.AddWithValue("@Empresa", DALConn.NullValueDB(Empresa))
                    da.Fill(dt)
                End Using
            End Using
            If dt IsNot Nothing Then
                ' Columns are read by position, so the procedure's column order decides which
                ' value comes first and which second in each clsSimples.
                lista = (From x As DataRow In dt
                         Select New clsSimples(x(0), x(1))).ToList
            End If
            lista.Insert(0, New clsSimples("", "Todos"))
        End Using
        Return lista
    End Function

End Class
