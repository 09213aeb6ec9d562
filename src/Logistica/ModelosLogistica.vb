' Loads logistics file templates of one kind through a shared, lazily created instance. It runs a
' stored procedure filtered by type and maps the rows with the inherited getLista.
Imports System.Data
Imports System.Data.SqlClient
Namespace Logistica
    Public Class ModelosLogistica
        Inherits dalBase

#Region "Modelos Logística"

        Private Shared MinhaInstancia As ModelosLogistica

        Public Shared Function GetInstance() As ModelosLogistica
            If MinhaInstancia Is Nothing Then
                MinhaInstancia = New ModelosLogistica
            End If
            Return MinhaInstancia
        End Function

        Public Function getModelosEntradaCaixas(Tipo As Classes.Logistica.TiposModelosLogistica) As List(Of Classes.Logistica.LogisticaModeloFicheiro)
            Using dt As New DataTable()
                Using sqlConnection1 As New SqlConnection(StringCnn)
                    sqlConnection1.Open()
                    Using sdaOr As New SqlDataAdapter("getLogisticaModelos", sqlConnection1)
                        sdaOr.SelectCommand.CommandType = CommandType.StoredProcedure
                        ' The enum is sent by its member name, not its numeric value, so renaming
                        ' an enum member changes what the procedure receives.
                        sdaOr.SelectCommand.Parameters.AddWithValue("@Tipo", Tipo.ToString)
                        ' There is no explicit Close here, because disposing the connection at the
                        ' end of its Using closes it.
                        sdaOr.Fill(dt)
                    End Using
                End Using
                Return getLista(Of Classes.Logistica.LogisticaModeloFicheiro)(dt, "")
            End Using
        End Function
#End Region
    End Class
End Namespace
