Imports SqlServer

''' <summary>
''' Base of the tests that go through the stand-in SQL Server: one server for the whole run, started on a free port;
''' each test starts with no answers and no recorded calls, and DALConn.StringCnn points at the server.
''' </summary>
Public MustInherit Class TesteServidor
    Private Shared Partilhado As ServidorSql

    Protected ReadOnly Property Servidor As ServidorSql

    Protected Sub New()
        If Partilhado Is Nothing Then Partilhado = New ServidorSql()
        Servidor = Partilhado
        Servidor.Limpar()
        DAL.DALConn.StringCnn = $"Data Source=127.0.0.1,{Servidor.Porta};Initial Catalog=PackGest;User ID=teste;Password=teste;Encrypt=False"
    End Sub

    ''' <summary>The answer of a procedure: one result set per table, in order.</summary>
    Protected Sub Responder(procedimento As String, ParamArray tabelas() As DataTable)
        Dim ds As New DataSet()
        For Each t As DataTable In tabelas
            ds.Tables.Add(t)
        Next
        Servidor.Responder(procedimento, ds)
    End Sub

    ''' <summary>
    ''' A table from "Nome:Tipo,..." (Tipo a System type name such as Int32, String, Guid) and its rows;
    ''' Nothing in a row is DBNull.
    ''' </summary>
    Protected Shared Function Tabela(colunas As String, ParamArray linhas()() As Object) As DataTable
        Dim t As New DataTable()
        For Each c As String In colunas.Split(","c)
            Dim partes() As String = c.Split(":"c)
            t.Columns.Add(partes(0).Trim(), Type.GetType("System." & partes(1).Trim(), True))
        Next
        For Each linha() As Object In linhas
            t.Rows.Add(linha.Select(Function(v) If(v, DBNull.Value)).ToArray())
        Next
        Return t
    End Function

    ''' <summary>The last call of a procedure; fails the test when there was none.</summary>
    Protected Function Chamada(procedimento As String) As Chamada
        Dim c As Chamada = Servidor.Chamadas.LastOrDefault(Function(x) String.Equals(x.Procedimento, procedimento, StringComparison.OrdinalIgnoreCase))
        Assert.True(c IsNot Nothing, $"{procedimento} was not called; calls: {String.Join(" | ", Servidor.Chamadas)}")
        Return c
    End Function

    ''' <summary>
    ''' The last call of a procedure, checked to have received these values, given as name, value, name, value...
    ''' (Nothing for NULL; the value's type counts, so 1 and 1L differ).
    ''' </summary>
    Protected Function Recebeu(procedimento As String, ParamArray nomesEValores() As Object) As Chamada
        Dim c As Chamada = Chamada(procedimento)
        For i As Integer = 0 To nomesEValores.Length - 1 Step 2
            Assert.Equal(Of Object)(If(nomesEValores(i + 1), DBNull.Value), c.Valor(CStr(nomesEValores(i))))
        Next
        Return c
    End Function

    ''' <summary>The names of the procedures called, in order.</summary>
    Protected Function Procedimentos() As String()
        Return Servidor.Chamadas.Select(Function(x) x.Procedimento).ToArray()
    End Function

    ''' <summary>Makes the stand-in fail the call number n (from 1) of a procedure while acao runs.</summary>
    Protected Sub FalharChamada(procedimento As String, n As Integer, acao As Action)
        Dim vistas = 0
        Dim h As SqlServer.ServidorSql.ChamadaRecebidaEventHandler =
            Sub(c)
                If String.Equals(c.Procedimento, procedimento, StringComparison.OrdinalIgnoreCase) Then
                    vistas += 1
                    If vistas = n Then Throw New InvalidOperationException("falha de teste")
                End If
            End Sub
        AddHandler Servidor.ChamadaRecebida, h
        Try
            Assert.ThrowsAny(Of Exception)(acao)
        Finally
            RemoveHandler Servidor.ChamadaRecebida, h
        End Try
    End Sub
End Class
