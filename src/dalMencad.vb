' Reads and writes Mencad records, keyed by Pais and Codigo_Postal, through stored procedures run
' on the inherited defaultDB. Inserir and Alterar send all five fields of a clsMencad, turning
' empty strings into SQL NULL; Eliminar and Ficha take only the two key values. Lista and Ficha
' both run ver_Mencad and copy the five columns into clsMencad objects, with DBNull mapped to
' Nothing. Each command and reader is disposed by a Using block before the method returns, and
' callers reach the class through the one shared instance from GetInstance.
Imports Classes
Imports System.Data.SqlClient
Public Class dalMencad

    Inherits dalBase

#Region "Singleton"

    ''' <summary>
    ''' Holds the single instance; it stays Nothing until GetInstance is first called.
    ''' </summary>
    Private Shared MinhaInstancia As dalMencad

    ''' <summary>
    ''' Creates the instance on the first call and returns that same object on every later call.
    ''' </summary>
    Public Shared Function GetInstance() As dalMencad
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New dalMencad
        End If

        Return MinhaInstancia

    End Function

    Public Sub Inserir(ByVal umMencad As clsMencad)
        Using objInserir As System.Data.Common.DbCommand = defaultDB.GetStoredProcCommand("Inserir_Mencad")
            ' Each field follows the same rule: Nothing or "" becomes DBNull.Value and any other
            ' text is sent unchanged, so a clsMencad with Zona = "" stores NULL in Zona.
            defaultDB.AddInParameter(objInserir, "Pais", DbType.String, If(String.IsNullOrEmpty(umMencad.Pais), DBNull.Value, umMencad.Pais))
            defaultDB.AddInParameter(objInserir, "Codigo_Postal", DbType.String, If(String.IsNullOrEmpty(umMencad.Codigo_Postal), DBNull.Value, umMencad.Codigo_Postal))
            defaultDB.AddInParameter(objInserir, "Procedencia", DbType.String, If(String.IsNullOrEmpty(umMencad.Procedencia), DBNull.Value, umMencad.Procedencia))
            defaultDB.AddInParameter(objInserir, "Zona", DbType.String, If(String.IsNullOrEmpty(umMencad.Zona), DBNull.Value, umMencad.Zona))
            defaultDB.AddInParameter(objInserir, "Terminal", DbType.String, If(String.IsNullOrEmpty(umMencad.Terminal), DBNull.Value, umMencad.Terminal))

            defaultDB.ExecuteNonQuery(objInserir)
        End Using
    End Sub

    Public Sub Eliminar(ByVal Pais As String, ByVal Codigo_Postal As String)
        Using objEliminar As System.Data.Common.DbCommand = defaultDB.GetStoredProcCommand("Eliminar_Mencad")
            ' Key values are passed as given; an empty string is sent as an empty string, not
            ' converted to NULL as in Inserir.
            defaultDB.AddInParameter(objEliminar, "Pais", DbType.String, Pais)
            defaultDB.AddInParameter(objEliminar, "Codigo_Postal", DbType.String, Codigo_Postal)

            defaultDB.ExecuteNonQuery(objEliminar)
        End Using
    End Sub

    Public Sub Alterar(ByVal umMencad As clsMencad)
        Using objAlterar As System.Data.Common.DbCommand = defaultDB.GetStoredProcCommand("Alterar_Mencad")
            ' Sends the same five parameters, under the same empty-to-NULL rule, as Inserir; the
            ' object carries no separate old key, so the key values sent are those currently on
            ' umMencad.
            defaultDB.AddInParameter(objAlterar, "Pais", DbType.String, If(String.IsNullOrEmpty(umMencad.Pais), DBNull.Value, umMencad.Pais))
            defaultDB.AddInParameter(objAlterar, "Codigo_Postal", DbType.String, If(String.IsNullOrEmpty(umMencad.Codigo_Postal), DBNull.Value, umMencad.Codigo_Postal))
            defaultDB.AddInParameter(objAlterar, "Procedencia", DbType.String, If(String.IsNullOrEmpty(umMencad.Procedencia), DBNull.Value, umMencad.Procedencia))
            defaultDB.AddInParameter(objAlterar, "Zona", DbType.String, If(String.IsNullOrEmpty(umMencad.Zona), DBNull.Value, umMencad.Zona))
            defaultDB.AddInParameter(objAlterar, "Terminal", DbType.String, If(String.IsNullOrEmpty(umMencad.Terminal), DBNull.Value, umMencad.Terminal))

            defaultDB.ExecuteNonQuery(objAlterar)
        End Using
    End Sub

    Public Function Lista() As List(Of clsMencad)
        Dim retorno As New List(Of clsMencad)
        ' Runs ver_Mencad with no parameters; when no rows come back the result is an empty list
        ' rather than Nothing.
        Using objLista As IDataReader = defaultDB.ExecuteReader("ver_Mencad")
            If objLista IsNot Nothing Then
                Dim umMencad As clsMencad
                While objLista.Read()
                    umMencad = New clsMencad
                    ' Each column is checked for DBNull separately, so one NULL column leaves only
                    ' that property Nothing while the others are filled.
                    umMencad.Pais = IIf(objLista!Pais Is DBNull.Value, Nothing, objLista!Pais)
                    umMencad.Codigo_Postal = IIf(objLista!Codigo_Postal Is DBNull.Value, Nothing, objLista!Codigo_Postal)
                    umMencad.Procedencia = IIf(objLista!Procedencia Is DBNull.Value, Nothing, objLista!Procedencia)
                    umMencad.Zona = IIf(objLista!Zona Is DBNull.Value, Nothing, objLista!Zona)
                    umMencad.Terminal = IIf(objLista!Terminal Is DBNull.Value, Nothing, objLista!Terminal)
                    retorno.Add(umMencad)
                End While
            End If
        End Using
        Return retorno
    End Function

    Public Function Ficha(ByVal Pais As String, ByVal Codigo_Postal As String) As clsMencad
        Dim umMencad As clsMencad = Nothing
        ' Reuses the ver_Mencad procedure that Lista calls, here with the Pais and Codigo_Postal
        ' parameters added.
        Using objFicha As System.Data.Common.DbCommand = defaultDB.GetStoredProcCommand("ver_Mencad")
            defaultDB.AddInParameter(objFicha, "Pais", DbType.String, Pais)
            defaultDB.AddInParameter(objFicha, "Codigo_Postal", DbType.String, Codigo_Postal)

            Using objLeitor As IDataReader = defaultDB.ExecuteReader(objFicha)
                If objLeitor IsNot Nothing Then
                    ' Only the first returned row is mapped; if none comes back the method returns
                    ' Nothing, so callers must check for it.
                    If objLeitor.Read() Then
                        umMencad = New clsMencad
                        umMencad.Pais = IIf(objLeitor!Pais Is DBNull.Value, Nothing, objLeitor!Pais)
                        umMencad.Codigo_Postal = IIf(objLeitor!Codigo_Postal Is DBNull.Value, Nothing, objLeitor!Codigo_Postal)
                        umMencad.Procedencia = IIf(objLeitor!Procedencia Is DBNull.Value, Nothing, objLeitor!Procedencia)
                        umMencad.Zona = IIf(objLeitor!Zona Is DBNull.Value, Nothing, objLeitor!Zona)
                        umMencad.Terminal = IIf(objLeitor!Terminal Is DBNull.Value, Nothing, objLeitor!Terminal)
                    End If
                End If
            End Using
        End Using
        Return umMencad
    End Function

#End Region

End Class
