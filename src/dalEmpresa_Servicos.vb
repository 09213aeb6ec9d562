''' <summary>
''' Reads and writes company–service records through stored procedures, and hands out one shared
''' instance through GetInstance. Inserir, Alterar and Eliminar each build a command on
''' DALConn.defaultDB, turn empty strings into DBNull and run it without reading any result. Lista
''' opens its own SqlClient connection, fills a DataTable and passes it to DALConn.getLista to build
''' the list. Ficha reads one row through defaultDB into a clsEmpresa_Servicos, or returns Nothing
''' when no row comes back.
''' </summary>
Public Class dalEmpresa_Servicos
    Inherits dalBase

    ''' <summary>
    ''' Shared across all callers; it stays Nothing until the first GetInstance call creates it.
    ''' </summary>
    Private Shared MinhaInstancia As dalEmpresa_Servicos

    Public Shared Function GetInstance() As dalEmpresa_Servicos
        ' The first call builds the object, and every later call returns that same object.
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New dalEmpresa_Servicos()
        End If

        Return MinhaInstancia
    End Function
    Public Sub Inserir(ByVal umEmpresa_Servico As Classes.clsEmpresa_Servicos)
        Using cmd As Common.DbCommand = DALConn.defaultDB.GetStoredProcCommand("Inserir_Empresa_Servico")
            ' Both Nothing and "" are sent as DBNull. For example, a Nome of "" reaches the
            ' procedure as NULL, not as an empty string.
            DALConn.defaultDB.AddInParameter(cmd, "Empresa", DbType.String, If(String.IsNullOrEmpty(umEmpresa_Servico.Empresa), DBNull.Value, umEmpresa_Servico.Empresa))
            DALConn.defaultDB.AddInParameter(cmd, "Servico", DbType.String, If(String.IsNullOrEmpty(umEmpresa_Servico.Servico), DBNull.Value, umEmpresa_Servico.Servico))
            DALConn.defaultDB.AddInParameter(cmd, "Nome", DbType.String, If(String.IsNullOrEmpty(umEmpresa_Servico.Nome), DBNull.Value, umEmpresa_Servico.Nome))
            DALConn.defaultDB.ExecuteNonQuery(cmd)
        End Using
    End Sub

    Public Sub Eliminar(ByVal Empresa As String, ByVal Servico As String)

        Using cmd As Common.DbCommand = DALConn.defaultDB.GetStoredProcCommand("Eliminar_Empresa_Servico")
            ' Only these two values reach the procedure, and an empty one is sent as NULL.
            DALConn.defaultDB.AddInParameter(cmd, "Empresa", DbType.String, If(String.IsNullOrEmpty(Empresa), DBNull.Value, Empresa))
            DALConn.defaultDB.AddInParameter(cmd, "Servico", DbType.String, If(String.IsNullOrEmpty(Servico), DBNull.Value, Servico))
            DALConn.defaultDB.ExecuteNonQuery(cmd)
        End Using
    End Sub

    Public Sub Alterar(ByVal umEmpresa_Servico As Classes.clsEmpresa_Servicos)
        Using cmd As Common.DbCommand = DALConn.defaultDB.GetStoredProcCommand("Alterar_Empresa_Servico")
            ' The same three fields as Inserir are sent; the procedure decides which row changes.
            DALConn.defaultDB.AddInParameter(cmd, "Empresa", DbType.String, If(String.IsNullOrEmpty(umEmpresa_Servico.Empresa), DBNull.Value, umEmpresa_Servico.Empresa))
            DALConn.defaultDB.AddInParameter(cmd, "Servico", DbType.String, If(String.IsNullOrEmpty(umEmpresa_Servico.Servico), DBNull.Value, umEmpresa_Servico.Servico))
            DALConn.defaultDB.AddInParameter(cmd, "Nome", DbType.String, If(String.IsNullOrEmpty(umEmpresa_Servico.Nome), DBNull.Value, umEmpresa_Servico.Nome))
            DALConn.defaultDB.ExecuteNonQuery(cmd)
        End Using
    End Sub


    Public Function Lista(ByVal Empresa As String) As List(Of Classes.clsEmpresa_Servicos)
        Using meuDt As New DataTable()
            ' The connection closes when this Using ends, after Fill has run and before the table
            ' is mapped.
            Using cnn As New SqlClient.SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using cmd As New SqlClient.SqlDataAdapter("ver_Empresa_Servicos", cnn)
                    cmd.SelectCommand.CommandType = CommandType.StoredProcedure
                    ' Unlike the other methods, an empty Empresa is passed as is, not as DBNull.
                    cmd.SelectCommand.Parameters.AddWithValue("@Empresa", Empresa)
                    cmd.Fill(meuDt)
                End Using
            End Using

            Return (DALConn.getLista(Of Classes.clsEmpresa_Servicos)(meuDt, ""))
        End Using
    End Function

    Public Function Ficha(ByVal Empresa As String, ByVal Servico As String) As Classes.clsEmpresa_Servicos
        Dim umEmpresa_Servico As Classes.clsEmpresa_Servicos = Nothing

        Using cmd As Common.DbCommand = DALConn.defaultDB.GetStoredProcCommand("ver_Empresa_Servico")
            ' The values go to the procedure unchanged, with no DBNull conversion.
            DALConn.defaultDB.AddInParameter(cmd, "Empresa", DbType.String, Empresa)
            DALConn.defaultDB.AddInParameter(cmd, "Servico", DbType.String, Servico)
            Using dr As IDataReader = DALConn.defaultDB.ExecuteReader(cmd)

                ' Only the first row is used, and callers must handle a Nothing result.
                If dr IsNot Nothing AndAlso dr.Read Then
                    umEmpresa_Servico = New Classes.clsEmpresa_Servicos
                    umEmpresa_Servico.Empresa = IIf(dr("Empresa") Is DBNull.Value, Nothing, dr("Empresa"))
                    umEmpresa_Servico.Servico = IIf(dr("Servico") Is DBNull.Value, Nothing, dr("Servico"))
                    umEmpresa_Servico.Nome = IIf(dr("Nome") Is DBNull.Value, Nothing, dr("Nome"))
                End If
            End Using

        End Using

        Return umEmpresa_Servico
    End Function

End Class
