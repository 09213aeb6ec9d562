' Data access for zones: each method wraps one stored procedure call through the inherited
' defaultDB and converts between clsZonas fields and procedure parameters or reader columns.
' Writes send empty strings as database NULL, and reads turn NULL columns back into Nothing, so a
' Descricao written as "" comes back as Nothing. Lista, Ficha and Pesquisa read the same Zona and
' Descricao columns, and Pesquisa copies them into a generic clsSimples. getTiposZona alone opens
' its own SqlConnection from StringCnn and fills a DataTable instead of using defaultDB.
Imports Classes
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data.Common
Imports Transportes.Global.Common.TextFormat
Imports System.Data.SqlClient

Public Class dalZonas
    Inherits dalBase

    ''' <summary>
    ''' Holds the object handed out by GetInstance, shared by every caller of that method.
    ''' </summary>
    Private Shared MinhaInstancia As dalZonas

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Creates the instance on the first call and returns that same object afterwards; the public
    ''' constructor still allows separate instances to be created directly.
    ''' </summary>
    Public Shared Function GetInstance() As dalZonas

        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New dalZonas()
        End If
        Return MinhaInstancia
    End Function

    Public Sub Inserir(ByVal umZona As clsZonas)

        Using oScope As DbCommand = defaultDB.GetStoredProcCommand("Inserir_Zona")
            ' An empty or Nothing value reaches the procedure as NULL, so Descricao = "" is stored
            ' as NULL rather than as an empty string.
            defaultDB.AddInParameter(oScope, "Zona", DbType.String, If(Not String.IsNullOrEmpty(umZona.Zona), umZona.Zona, DBNull.Value))
            defaultDB.AddInParameter(oScope, "Descricao", DbType.String, If(Not String.IsNullOrEmpty(umZona.Descricao), umZona.Descricao, DBNull.Value))

            defaultDB.ExecuteNonQuery(oScope)
        End Using
    End Sub

    Public Sub Eliminar(ByVal Zona As String)
        Using oScope As DbCommand = defaultDB.GetStoredProcCommand("Eliminar_Zona")
            ' Unlike Inserir, Zona is passed unchanged, so an empty string reaches the procedure
            ' as an empty string, not as NULL.
            defaultDB.AddInParameter(oScope, "Zona", DbType.String, Zona)
            defaultDB.ExecuteNonQuery(oScope)
        End Using
    End Sub

    Public Sub Alterar(ByVal umZona As clsZonas)

        Using oScope As DbCommand = defaultDB.GetStoredProcCommand("Alterar_Zona")

            ' Both fields follow the same empty-to-NULL rule as Inserir.
            defaultDB.AddInParameter(oScope, "Zona", DbType.String, If(Not String.IsNullOrEmpty(umZona.Zona), umZona.Zona, DBNull.Value))
            defaultDB.AddInParameter(oScope, "Descricao", DbType.String, If(Not String.IsNullOrEmpty(umZona.Descricao), umZona.Descricao, DBNull.Value))


            defaultDB.ExecuteNonQuery(oScope)
        End Using
    End Sub

    Public Function Lista() As List(Of clsZonas)

        Dim umaLista As New List(Of clsZonas)
        ' ver_Zonas is called by name with no parameters; when it yields no rows the method
        ' returns an empty list, never Nothing.
        Using iDR As IDataReader = defaultDB.ExecuteReader("ver_Zonas")
            If Not iDR Is Nothing Then
                Dim umZona As clsZonas
                Do While (iDR.Read())
                    umZona = New clsZonas
                    ' A NULL column becomes Nothing rather than DBNull; IIf evaluates both
                    ' branches, so the column is read in either case.
                    umZona.Zona = IIf(iDR("Zona") Is DBNull.Value, Nothing, iDR("Zona"))
                    umZona.Descricao = IIf(iDR("Descricao") Is DBNull.Value, Nothing, iDR("Descricao"))


                    umaLista.Add(umZona)
                Loop
            End If
        End Using

        Return umaLista

    End Function

    Public Function Ficha(ByVal Zona As String) As clsZonas
        Dim umZona As clsZonas = Nothing
        Using oScope As DbCommand = defaultDB.GetStoredProcCommand("ver_Zona")
            defaultDB.AddInParameter(oScope, "Zona", DbType.String, Zona)
            Using iDR As IDataReader = defaultDB.ExecuteReader(oScope)
                If Not iDR Is Nothing Then
                    ' Only the first row is used; when ver_Zona returns none, Ficha returns
                    ' Nothing.
                    If (iDR.Read()) Then
                        umZona = New clsZonas
                        umZona.Zona = IIf(iDR("Zona") Is DBNull.Value, Nothing, iDR("Zona"))
                        umZona.Descricao = IIf(iDR("Descricao") Is DBNull.Value, Nothing, iDR("Descricao"))


                    End If
                End If
            End Using
        End Using
        Return umZona
    End Function

    Public Function Pesquisa(ByVal Zona As String) As clsSimples
        Dim umaEntidade As clsSimples = Nothing
        Using oScope As DbCommand = defaultDB.GetStoredProcCommand("ver_Zona")
            defaultDB.AddInParameter(oScope, "Zona", DbType.String, Zona)

            Using iDR As IDataReader = defaultDB.ExecuteReader(oScope)
                If Not iDR Is Nothing Then
                    If (iDR.Read()) Then
                        'uma entidade
                        umaEntidade = New clsSimples
                        ' Runs the same ver_Zona call as Ficha, but maps the row onto a generic
                        ' code and name pair, with Zona going into Codigo and Descricao into Nome.
                        umaEntidade.Codigo = IIf(iDR("Zona") Is DBNull.Value, Nothing, iDR("Zona"))
                        umaEntidade.Nome = IIf(iDR("Descricao") Is DBNull.Value, Nothing, iDR("Descricao"))


                    End If
                End If
            End Using
        End Using

        Return umaEntidade
    End Function

    Public Function getTiposZona() As List(Of TipoZona)

        Using dt As New DataTable
            ' Uses ADO.NET directly with StringCnn rather than defaultDB; the connection is closed
            ' when this Using ends, before the rows are converted.
            Using cn As New Data.SqlClient.SqlConnection(StringCnn)
                cn.Open()

                Using da As New SqlDataAdapter("getTiposZona", cn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure


                    da.Fill(dt)
                End Using
            End Using

            ' The list is built from the filled table before the outer Using disposes it.
            Return getLista(Of TipoZona)(dt, "")
        End Using

    End Function
End Class
