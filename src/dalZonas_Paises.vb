' Data access for the link between a zone and a service, country and client: rows are inserted,
' changed, deleted and read through stored procedures on the inherited defaultDB and mapped to
' clsZonas_Paises. Eliminar and Ficha locate a row by Servico, Pais and Cliente only, and Zona is
' never sent to them. Every string parameter in this class, keys included, turns an empty or
' Nothing value into NULL. Reads turn NULL columns back into Nothing, so an empty Cliente written
' by Inserir is read back as Nothing.
Imports Classes
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data.Common

Public Class dalZonas_Paises
    Inherits dalBase

    ''' <summary>
    ''' Holds the object handed out by GetInstance, shared by every caller of that method.
    ''' </summary>
    Private Shared MinhaInstancia As dalZonas_Paises

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Creates the instance on the first call and returns that same object afterwards; the public
    ''' constructor still allows separate instances to be created directly.
    ''' </summary>
    Public Shared Function GetInstance() As dalZonas_Paises

        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New dalZonas_Paises()
        End If
        Return MinhaInstancia
    End Function

    Public Sub Inserir(ByVal umZona_Pais As clsZonas_Paises)

        Using oScope As DbCommand = defaultDB.GetStoredProcCommand("Inserir_Zona_Pais")
            ' Each of the four values is sent as NULL when it is empty or Nothing, so Cliente = ""
            ' is passed as NULL.
            defaultDB.AddInParameter(oScope, "Servico", DbType.String, If(Not String.IsNullOrEmpty(umZona_Pais.Servico), umZona_Pais.Servico, DBNull.Value))
            defaultDB.AddInParameter(oScope, "Zona", DbType.String, If(Not String.IsNullOrEmpty(umZona_Pais.Zona), umZona_Pais.Zona, DBNull.Value))
            defaultDB.AddInParameter(oScope, "Pais", DbType.String, If(Not String.IsNullOrEmpty(umZona_Pais.Pais), umZona_Pais.Pais, DBNull.Value))
            defaultDB.AddInParameter(oScope, "Cliente", DbType.String, If(Not String.IsNullOrEmpty(umZona_Pais.Cliente), umZona_Pais.Cliente, DBNull.Value))

            defaultDB.ExecuteNonQuery(oScope)
        End Using
    End Sub

    ''' <summary>
    ''' Servico, Pais and Cliente identify the row, and Zona is not sent. Unlike dalZonas.Eliminar,
    ''' empty key values are converted to NULL here, which keeps them in line with what Inserir
    ''' stored.
    ''' </summary>
    Public Sub Eliminar(ByVal Servico As String, ByVal Pais As String, ByVal Cliente As String)
        Using oScope As DbCommand = defaultDB.GetStoredProcCommand("Eliminar_Zona_Pais")
            defaultDB.AddInParameter(oScope, "Servico", DbType.String, If(Not String.IsNullOrEmpty(Servico), Servico, DBNull.Value))
            defaultDB.AddInParameter(oScope, "Pais", DbType.String, If(Not String.IsNullOrEmpty(Pais), Pais, DBNull.Value))
            defaultDB.AddInParameter(oScope, "Cliente", DbType.String, If(Not String.IsNullOrEmpty(Cliente), Cliente, DBNull.Value))
            defaultDB.ExecuteNonQuery(oScope)
        End Using
    End Sub

    Public Sub Alterar(ByVal umZona_Pais As clsZonas_Paises)

        Using oScope As DbCommand = defaultDB.GetStoredProcCommand("Alterar_Zona_Pais")

            ' All four fields are sent under the same NULL rule as Inserir; which of them select
            ' the row to change is decided inside Alterar_Zona_Pais.
            defaultDB.AddInParameter(oScope, "Servico", DbType.String, If(Not String.IsNullOrEmpty(umZona_Pais.Servico), umZona_Pais.Servico, DBNull.Value))
            defaultDB.AddInParameter(oScope, "Zona", DbType.String, If(Not String.IsNullOrEmpty(umZona_Pais.Zona), umZona_Pais.Zona, DBNull.Value))
            defaultDB.AddInParameter(oScope, "Pais", DbType.String, If(Not String.IsNullOrEmpty(umZona_Pais.Pais), umZona_Pais.Pais, DBNull.Value))
            defaultDB.AddInParameter(oScope, "Cliente", DbType.String, If(Not String.IsNullOrEmpty(umZona_Pais.Cliente), umZona_Pais.Cliente, DBNull.Value))

            defaultDB.ExecuteNonQuery(oScope)
        End Using
    End Sub

    Public Function Lista() As List(Of clsZonas_Paises)

        Dim umaLista As New List(Of clsZonas_Paises)
        ' ver_Zonas_Paises is called by name with no parameters; when it yields no rows the method
        ' returns an empty list, never Nothing.
        Using iDR As IDataReader = defaultDB.ExecuteReader("ver_Zonas_Paises")
            If Not iDR Is Nothing Then
                Dim umZona_Pais As clsZonas_Paises
                Do While (iDR.Read())
                    umZona_Pais = New clsZonas_Paises
                    ' A NULL column becomes Nothing rather than DBNull; IIf evaluates both
                    ' branches, so each column is read in either case.
                    umZona_Pais.Servico = IIf(iDR("Servico") Is DBNull.Value, Nothing, iDR("Servico"))
                    umZona_Pais.Zona = IIf(iDR("Zona") Is DBNull.Value, Nothing, iDR("Zona"))
                    umZona_Pais.Pais = IIf(iDR("Pais") Is DBNull.Value, Nothing, iDR("Pais"))
                    umZona_Pais.Cliente = IIf(iDR("Cliente") Is DBNull.Value, Nothing, iDR("Cliente"))


                    umaLista.Add(umZona_Pais)
                Loop
            End If
        End Using

        Return umaLista

    End Function

    Public Function Ficha(ByVal Servico As String, ByVal Pais As String, ByVal Cliente As String) As clsZonas_Paises
        Dim umZona_Pais As clsZonas_Paises = Nothing
        Using oScope As DbCommand = defaultDB.GetStoredProcCommand("ver_Zona_Pais")
            ' Like Eliminar, these values use the same NULL conversion as Inserir. An empty Cliente is
            ' sent as the NULL that Inserir sends for it.
            defaultDB.AddInParameter(oScope, "Servico", DbType.String, If(Not String.IsNullOrEmpty(Servico), Servico, DBNull.Value))
            defaultDB.AddInParameter(oScope, "Pais", DbType.String, If(Not String.IsNullOrEmpty(Pais), Pais, DBNull.Value))
            defaultDB.AddInParameter(oScope, "Cliente", DbType.String, If(Not String.IsNullOrEmpty(Cliente), Cliente, DBNull.Value))
            Using iDR As IDataReader = defaultDB.ExecuteReader(oScope)
                If Not iDR Is Nothing Then
                    ' Only the first matching row is used; when ver_Zona_Pais returns none, Ficha
                    ' returns Nothing.
                    If (iDR.Read()) Then
                        umZona_Pais = New clsZonas_Paises
                        umZona_Pais.Servico = IIf(iDR("Servico") Is DBNull.Value, Nothing, iDR("Servico"))
                        umZona_Pais.Zona = IIf(iDR("Zona") Is DBNull.Value, Nothing, iDR("Zona"))
                        umZona_Pais.Pais = IIf(iDR("Pais") Is DBNull.Value, Nothing, iDR("Pais"))
                        umZona_Pais.Cliente = IIf(iDR("Cliente") Is DBNull.Value, Nothing, iDR("Cliente"))


                    End If
                End If
            End Using
        End Using
        Return umZona_Pais
    End Function
End Class
