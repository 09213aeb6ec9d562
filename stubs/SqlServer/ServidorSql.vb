' Stand-in for SQL Server (a host program not rebuilt here): the server, its answers and its record of calls.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' A plain stand-in for SQL Server on 127.0.0.1: speaks enough TDS for System.Data.SqlClient, knows no procedure by itself
''' and answers each call from the DataSet given for that procedure.
''' </summary>
Public Class ServidorSql
    Implements IDisposable

    Private ReadOnly ouvinte As TcpListener
    Private ReadOnly respostas As New Dictionary(Of String, DataSet)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly registro As New List(Of Chamada)
    Private ReadOnly clientes As New List(Of TcpClient)
    Private ultimaTransacao As Long
    Private parado As Boolean

    ''' <summary>Raised for each call received (from the connection's thread).</summary>
    Public Event ChamadaRecebida(c As Chamada)

    ''' <summary>Starts listening on 127.0.0.1 at once; port 0 takes a free port.</summary>
    Public Sub New(Optional porta As Integer = 0)
        ouvinte = New TcpListener(IPAddress.Loopback, porta)
        ouvinte.Start()
        Me.Porta = CType(ouvinte.LocalEndpoint, IPEndPoint).Port
        Dim t As New Thread(AddressOf Aceitar) With {.IsBackground = True, .Name = "ServidorSql " & Me.Porta}
        t.Start()
    End Sub

    Public ReadOnly Property Porta As Integer

    ''' <summary>Sets or replaces the answer of a procedure (name compared case-insensitively).</summary>
    Public Sub Responder(procedimento As String, resposta As DataSet)
        SyncLock respostas
            respostas(procedimento) = resposta
        End SyncLock
    End Sub

    ''' <summary>Each PROCEDURE.xml in the folder (a DataSet written with its schema) becomes the answer of PROCEDURE.</summary>
    Public Sub CarregarPasta(pasta As String)
        For Each arquivo In Directory.GetFiles(pasta, "*.xml")
            Dim ds As New DataSet()
            ds.ReadXml(arquivo, XmlReadMode.ReadSchema)
            Responder(Path.GetFileNameWithoutExtension(arquivo), ds)
        Next
    End Sub

    ''' <summary>Forgets all answers and all recorded calls.</summary>
    Public Sub Limpar()
        SyncLock respostas
            respostas.Clear()
        End SyncLock
        SyncLock registro
            registro.Clear()
        End SyncLock
    End Sub

    ''' <summary>A copy of the calls recorded so far, in order.</summary>
    Public ReadOnly Property Chamadas As List(Of Chamada)
        Get
            SyncLock registro
                Return New List(Of Chamada)(registro)
            End SyncLock
        End Get
    End Property

    ''' <summary>The answer for a name as sent ("dbo.Proc", "[dbo].[Proc]"), else for its last part without brackets.</summary>
    Friend Function Resposta(procedimento As String) As DataSet
        Dim ds As DataSet = Nothing
        SyncLock respostas
            If respostas.TryGetValue(procedimento, ds) Then Return ds
            Dim ultimo = procedimento.Split("."c).Last().Trim("["c, "]"c)
            Return If(respostas.TryGetValue(ultimo, ds), ds, Nothing)
        End SyncLock
    End Function

    Friend Sub Registrar(c As Chamada)
        SyncLock registro
            registro.Add(c)
        End SyncLock
        RaiseEvent ChamadaRecebida(c)
    End Sub

    Friend Function NovaTransacao() As Long
        Return Interlocked.Increment(ultimaTransacao)
    End Function

    Private Sub Aceitar()
        Do
            Dim cliente As TcpClient
            Try
                cliente = ouvinte.AcceptTcpClient()
            Catch
                Return                                             ' listener stopped
            End Try
            cliente.NoDelay = True
            SyncLock clientes
                If parado Then cliente.Close() : Return
                clientes.Add(cliente)
            End SyncLock
            Dim t As New Thread(
                Sub()
                    Call New Conexao(Me, cliente).Executar()
                    SyncLock clientes
                        clientes.Remove(cliente)
                    End SyncLock
                End Sub) With {.IsBackground = True, .Name = "ServidorSql conexão"}
            t.Start()
        Loop
    End Sub

    ''' <summary>Stops listening and closes every connection.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        SyncLock clientes
            If parado Then Return
            parado = True
            ouvinte.Stop()
            For Each c In clientes : c.Close() : Next
            clientes.Clear()
        End SyncLock
    End Sub
End Class
