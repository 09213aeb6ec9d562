' Reads and writes series records (code, description and default flag) through stored procedures
' on the inherited defaultDB, and maps each row to a clsSeries. One shared instance is created on
' the first GetInstance call and reused after that. Inserir, Alterar and Eliminar send parameters
' and keep no result, while Lista and Ficha read rows back. Missing or empty strings go to the
' database as NULL, and NULL columns come back as Nothing.
Imports System.Data.Common
Imports Classes
Imports Transportes.Global.Common

Public Class dalSeries
    Inherits dalBase

    ''' <summary>
    ''' Shared by every caller, and Nothing until GetInstance first runs.
    ''' </summary>
    Private Shared MinhaInstancia As dalSeries

    Public Shared Function GetInstance() As dalSeries
        ' The first call builds the instance, and every later call returns that same object.
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New dalSeries()
        End If

        Return MinhaInstancia
    End Function

    Public Sub Inserir(ByVal umSerie As clsSeries)
        Using cmd As DbCommand = defaultDB.GetStoredProcCommand("Inserir_Serie")
            ' IIf turns both Nothing and "" into DBNull, so an empty Serie is stored as NULL
            ' rather than as an empty string.
            defaultDB.AddInParameter(cmd, "Serie", DbType.String, IIf(String.IsNullOrEmpty(umSerie.Serie), DBNull.Value, umSerie.Serie))
            defaultDB.AddInParameter(cmd, "Descricao", DbType.String, IIf(String.IsNullOrEmpty(umSerie.Descricao), DBNull.Value, umSerie.Descricao))
            ' The flag is passed as it is, with no NULL case.
            defaultDB.AddInParameter(cmd, "Por_Defeito", DbType.Boolean, umSerie.Por_Defeito)
            defaultDB.ExecuteNonQuery(cmd)
        End Using
    End Sub
    Public Sub Eliminar(ByVal Serie As String)
        Using cmd As DbCommand = defaultDB.GetStoredProcCommand("Eliminar_Serie")
            ' An empty code reaches the procedure as NULL, the same way as in Inserir.
            defaultDB.AddInParameter(cmd, "Serie", DbType.String, IIf(String.IsNullOrEmpty(Serie), DBNull.Value, Serie))
            defaultDB.ExecuteNonQuery(cmd)
        End Using
    End Sub
    Public Sub Alterar(ByVal umSerie As clsSeries)
        Using cmd As DbCommand = defaultDB.GetStoredProcCommand("Alterar_Serie")
            defaultDB.AddInParameter(cmd, "Serie", DbType.String, IIf(String.IsNullOrEmpty(umSerie.Serie), DBNull.Value, umSerie.Serie))
            defaultDB.AddInParameter(cmd, "Descricao", DbType.String, IIf(String.IsNullOrEmpty(umSerie.Descricao), DBNull.Value, umSerie.Descricao))
            defaultDB.AddInParameter(cmd, "Por_Defeito", DbType.Boolean, umSerie.Por_Defeito)
            defaultDB.ExecuteNonQuery(cmd)
        End Using
    End Sub

    Public Function Lista() As List(Of clsSeries)
        Dim listaSeries As New List(Of clsSeries)

        ' Using disposes the reader, and a Nothing reader skips the loop, so the method returns an
        ' empty list.
        Using rdr As IDataReader = defaultDB.ExecuteReader("ver_Series")
            If rdr IsNot Nothing Then
                Do While rdr.Read()
                    Dim novoSerie As New clsSeries
                    novoSerie.Serie = IIf(rdr("Serie") Is DBNull.Value, Nothing, rdr("Serie"))
                    novoSerie.Descricao = IIf(rdr("Descricao") Is DBNull.Value, Nothing, rdr("Descricao"))
                    ' For a NULL column Nothing is assigned, and the property's own type decides
                    ' what that becomes.
                    novoSerie.Por_Defeito = IIf(rdr("Por_Defeito") Is DBNull.Value, Nothing, rdr("Por_Defeito"))
                    listaSeries.Add(novoSerie)
                Loop
            End If
        End Using

        Return listaSeries
    End Function

    Public Function Ficha(ByVal Serie As String) As clsSeries
        Dim umSerie As clsSeries = Nothing

        Using cmd As DbCommand = defaultDB.GetStoredProcCommand("ver_Serie")
            ' Unlike the write methods, the code is passed without the empty-to-NULL step, so ""
            ' is sent as an empty string.
            defaultDB.AddInParameter(cmd, "Serie", DbType.String, Serie)

            Using rdr As IDataReader = defaultDB.ExecuteReader(cmd)
                ' Only the first row is read, and with no row the method returns Nothing.
                If rdr IsNot Nothing AndAlso rdr.Read() Then
                    umSerie = New clsSeries
                    umSerie.Serie = IIf(rdr("Serie") Is DBNull.Value, Nothing, rdr("Serie"))
                    umSerie.Descricao = IIf(rdr("Descricao") Is DBNull.Value, Nothing, rdr("Descricao"))
                    umSerie.Por_Defeito = IIf(rdr("Por_Defeito") Is DBNull.Value, Nothing, rdr("Por_Defeito"))
                End If
            End Using
        End Using

        Return umSerie
    End Function
End Class
