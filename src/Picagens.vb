' Sends scan records and barcode lists to SQL Server stored procedures, packing each list into one
' serialized parameter and turning the returned rows into lists. Callers share one lazily created
' instance, but each call opens and disposes its own connection, so calls keep no database state
' between them.
Imports Classes
Imports Transportes.Global.Common.TextFormat
Imports System.Data.SqlClient
Public Class Picagens
    Inherits dalBase
    Private Shared MinhaInstancia As Picagens

    ''' <summary>
    ''' The first call creates the instance and every later call returns that same one.
    ''' </summary>
    Public Shared Function GetInstance() As Picagens
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New Picagens
        End If
        Return MinhaInstancia
    End Function

    Public Function Inserir(ByVal Lista As List(Of Picagem)) As List(Of ErroPicagem)
        If Lista IsNot Nothing Then
            ' Scans whose barcode begins with "[)>" are dropped before sending; a null list is
            ' passed through unfiltered.
            Lista = Lista.Where(Function(x) x.Barcode.StartsWith("[)>") = False).ToList
        End If
        Using dt As New DataTable
            Using Scn As New SqlConnection(DALConn.StringCnn)
                Scn.Open()
                Using s As New SqlDataAdapter("RegistarPicagensPDA", Scn)
                    s.SelectCommand.CommandType = CommandType.StoredProcedure
                    s.SelectCommand.Parameters.AddWithValue("@Picagens", TextFormatHelper.SerializeObject(Lista))
                    s.Fill(dt)
                End Using
                Scn.Close()
            End Using
            ' Each row the procedure returns becomes one ErroPicagem in the result.
            Return DALConn.getLista(Of ErroPicagem)(dt, "")
        End Using
    End Function


    Public Function VerificarBarCodePicagem(ByVal Lista As List(Of String), ByVal DataInicio As Date, ByVal DataFim As Date) As List(Of String)

        Using dt As New DataTable
            Using Scn As New SqlConnection(DALConn.StringCnn)
                Scn.Open()
                Using s As New SqlDataAdapter("VerificarBarCodePicagem", Scn)
                    s.SelectCommand.CommandType = CommandType.StoredProcedure
                    s.SelectCommand.Parameters.AddWithValue("@BarCodes", TextFormatHelper.SerializeObject(Lista))
                    s.SelectCommand.Parameters.AddWithValue("@DataInicio", DataInicio)
                    s.SelectCommand.Parameters.AddWithValue("@DataFim", DataFim)
                    s.Fill(dt)
                End Using
                Scn.Close()
            End Using

            ' Reads the first column of each row as a Char array and builds a string from it; an
            ' empty result set gives an empty list.
            Return dt?.Rows.Cast(Of Object)().Select(Function(x) New String(CType(x(0), Char()))).ToList()

        End Using
    End Function
End Class
