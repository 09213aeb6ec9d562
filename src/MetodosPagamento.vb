' Reads the payment methods from the getMetodosPagamento stored procedure and maps each row by
' hand to a Classes.MetodoPagamento, filling only its Metodo field; GetInstance hands out one
' shared instance.
Option Explicit On


Public Class MetodosPagamento
    Inherits dalBase

    Private Shared MinhaInstancia As MetodosPagamento
    Shared Function GetInstance() As MetodosPagamento
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New MetodosPagamento()
        End If
        Return MinhaInstancia
    End Function


    Public Function Lista() As List(Of Classes.MetodoPagamento)

        Dim resultado As List(Of Classes.MetodoPagamento) = New List(Of Classes.MetodoPagamento)

        Using dt As DataTable = New DataTable

            Using cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(StringCnn)

                cn.Open()

                Using da As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter("getMetodosPagamento", cn)

                    da.SelectCommand.CommandType = CommandType.StoredProcedure

                    da.Fill(dt)

                    cn.Close()

                End Using

            End Using

            If dt IsNot Nothing Then

                ' dt.Rows is a non-generic collection, so x is typed Object and x("Metodo") is
                ' resolved at run time against the DataRow default Item; an empty table gives an
                ' empty list.
                resultado = (From x In dt.Rows
                             Select New Classes.MetodoPagamento() With {
                                 .Metodo = x("Metodo")
                             }).ToList
            End If

        End Using

        Return resultado

    End Function

End Class
