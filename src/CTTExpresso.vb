' Reads this carrier's account and distribution-centre records from SQL Server through stored
' procedures and turns the rows into objects with DALConn. Each method opens its own connection,
' fills a DataTable, closes the connection and only then converts the rows, so no method depends
' on another's state. GetInstance hands out one shared instance.
Imports System.Data.SqlClient


Imports Classes

Public Class CTTExpresso
    Inherits dalBase
    Private Shared MinhaInstancia As CTTExpresso
    ''' <summary>
    ''' Creates the shared instance on the first call; every later call returns that same object.
    ''' </summary>
    Public Shared Function GetInstance() As CTTExpresso
        If MinhaInstancia Is Nothing Then MinhaInstancia = New CTTExpresso
        Return MinhaInstancia
    End Function

    ''' <summary>
    ''' Returns the account matching Conta; turning the filled table into one object is left to
    ''' DALConn.getFicha.
    ''' </summary>
    Public Function Ficha(Conta As String) As ContaCTTExpresso
        Using dt As New DataTable
            Using cnn As New SqlConnection(DALConn.StringCnn)

                cnn.Open()
                Using da As New SqlDataAdapter("getContaCTTExpresso", cnn)

                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Conta", Conta)
                    da.Fill(dt)

                    cnn.Close()
                End Using
            End Using

            ' Runs after the connection has been disposed, which works because Fill already copied
            ' the rows into dt.
            Dim result As ContaCTTExpresso = DALConn.getFicha(Of ContaCTTExpresso)(dt, "")
            Return result

        End Using
    End Function

    Public Function Lista() As List(Of ContaCTTExpresso)
        Using dt As New DataTable
            Using cnn As New SqlConnection(DALConn.StringCnn)

                cnn.Open()
                Using da As New SqlDataAdapter("getContasCTTExpresso", cnn)

                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.Fill(dt)

                    cnn.Close()
                End Using
            End Using

            Dim result As List(Of ContaCTTExpresso) = DALConn.getLista(Of ContaCTTExpresso)(dt, "")
            Return result

        End Using
    End Function

    Public Function ListaCentros() As List(Of CTTExpressoCentroDistribuicao)
        ' Created before the query so that a table with no rows still yields an empty list.
        Dim result As New List(Of CTTExpressoCentroDistribuicao)

        Using dt As New DataTable
            Using cnn As New SqlConnection(DALConn.StringCnn)

                cnn.Open()
                Using da As New SqlDataAdapter("getCTTExpressoCentroDistribuicao", cnn)

                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.Fill(dt)

                    cnn.Close()
                End Using
            End Using

            If dt IsNot Nothing Then

                For Each dr As DataRow In dt.Rows
                    ' Each row is read twice: once with an empty second argument for the centre,
                    ' and once with "Morada" for its address object, which is attached to the
                    ' centre before the centre is added.
                    Dim oCentro As CTTExpressoCentroDistribuicao = DALConn.getFicha(Of CTTExpressoCentroDistribuicao)(dr, "")
                    oCentro.Morada = DALConn.getFicha(Of clsMorada)(dr, "Morada")
                    result.Add(oCentro)

                Next

            End If

            Return result
        End Using
    End Function
End Class
