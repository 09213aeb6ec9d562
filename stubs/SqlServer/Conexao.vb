' Stand-in for SQL Server (a host program not rebuilt here): one client connection speaking TDS 7.4.
Imports System.IO
Imports System.Linq
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions

Friend Class Conexao
    Private ReadOnly servidor As ServidorSql
    Private ReadOnly cliente As TcpClient
    Private ReadOnly rede As NetworkStream
    Private tamanhoPacote As Integer = 4096
    Private transacao As Long
    Private w As BinaryWriter                  ' the answer being built

    ' A batch that is only a (possibly qualified) name is a call of that procedure.
    Shared ReadOnly Identificador As New Regex("^(\[[^\]]+\]|[\p{L}_#@][\p{L}\p{N}_#@$]*)(\.(\[[^\]]+\]|[\p{L}_#@][\p{L}\p{N}_#@$]*)){0,3}$")
    Shared ReadOnly ProcIds As String() = {"", "sp_cursor", "sp_cursoropen", "sp_cursorprepare", "sp_cursorexecute", "sp_cursorprepexec",
        "sp_cursorunprepare", "sp_cursorfetch", "sp_cursoroption", "sp_cursorclose", "sp_executesql", "sp_prepare", "sp_execute",
        "sp_prepexec", "sp_prepexecrpc", "sp_unprepare"}

    Public Sub New(servidor As ServidorSql, cliente As TcpClient)
        Me.servidor = servidor : Me.cliente = cliente : rede = cliente.GetStream()
    End Sub

    ''' <summary>Reads messages and answers each one until the client goes away.</summary>
    Public Sub Executar()
        Try
            Dim tipo As Byte, dados As Byte() = Nothing
            Do While LerMensagem(tipo, dados)
                If dados Is Nothing Then Continue Do               ' the client told us to ignore it
                Dim ms As New MemoryStream()
                w = New BinaryWriter(ms)
                Try
                    Tratar(tipo, dados)
                Catch ex As Exception
                    ms.SetLength(0)
                    Erro(ex.Message)
                End Try
                w.Flush()
                Enviar(ms.ToArray())
            Loop
        Catch
            ' connection closed or broken: just drop it
        Finally
            cliente.Close()
        End Try
    End Sub

    ''' <summary>One message: the payloads of its packets up to the one marked end-of-message.</summary>
    Private Function LerMensagem(ByRef tipo As Byte, ByRef dados As Byte()) As Boolean
        Dim corpo As New MemoryStream(), cabecalho(7) As Byte, ignorar = False
        Do
            If rede.ReadAtLeast(cabecalho, 8, False) < 8 Then Return False
            tipo = cabecalho(0)
            Dim parte(Math.Max(0, (CInt(cabecalho(2)) << 8 Or cabecalho(3)) - 8) - 1) As Byte
            rede.ReadExactly(parte)
            corpo.Write(parte)
            If (cabecalho(1) And 2) <> 0 Then ignorar = True
        Loop Until (cabecalho(1) And 1) <> 0
        dados = If(ignorar, Nothing, corpo.ToArray())
        Return True
    End Function

    ''' <summary>Sends an answer as tabular-result packets of the negotiated size.</summary>
    Private Sub Enviar(dados As Byte())
        Dim pos = 0, numero = 1
        Do
            Dim n = Math.Min(tamanhoPacote - 8, dados.Length - pos)
            Dim pacote(n + 7) As Byte
            pacote(0) = 4
            pacote(1) = If(pos + n >= dados.Length, 1, 0)
            pacote(2) = CByte((n + 8) >> 8) : pacote(3) = CByte((n + 8) And &HFF)
            pacote(5) = 51 : pacote(6) = CByte(numero And &HFF)
            Buffer.BlockCopy(dados, pos, pacote, 8, n)
            rede.Write(pacote)
            pos += n : numero += 1
        Loop While pos < dados.Length
        rede.Flush()
    End Sub

    Private Sub Tratar(tipo As Byte, dados As Byte())
        Select Case tipo
            Case &H12 : PreLogin()
            Case &H10 : Login(dados)
            Case &H1 : Lote(dados)
            Case &H3 : Rpc(dados)
            Case &HE : GerirTransacao(dados)
            Case &H6 : Done(&HFD, &H20, 0, 0)                     ' attention
            Case Else : Throw New NotSupportedException($"TDS message type {tipo} is not supported by the stand-in")
        End Select
    End Sub

    Private Sub PreLogin()
        ' VERSION, ENCRYPTION = not supported, INSTOPT, MARS = off; then their data
        Dim opcoes = {(0, New Byte() {16, 0, 0, 0, 0, 0}), (1, New Byte() {2}), (2, New Byte() {0}), (4, New Byte() {0})}
        Dim pos = opcoes.Length * 5 + 1
        For Each o In opcoes
            w.B(o.Item1) : w.B(pos >> 8) : w.B(pos) : w.B(0) : w.B(o.Item2.Length)
            pos += o.Item2.Length
        Next
        w.B(&HFF)
        For Each o In opcoes : w.Write(o.Item2) : Next
    End Sub

    ''' <summary>
    ''' Unlike SQL Server, no user name or password is read or checked, and an empty database name
    ''' always becomes master rather than the login's default database.
    ''' </summary>
    Private Sub Login(d As Byte())
        Dim pedido = BitConverter.ToInt32(d, 8)
        tamanhoPacote = If(pedido < 512 OrElse pedido > 32767, 4096, pedido)
        Dim banco = Encoding.Unicode.GetString(d, BitConverter.ToUInt16(d, 68), BitConverter.ToUInt16(d, 70) * 2)
        If banco = "" Then banco = "master"
        EnvChange(1, banco, "master")
        EnvChange(7, TipoTds.ColacaoPadrao, New Byte() {})
        Dim nome = "Stand-in SQL Server"                          ' LOGINACK: SQL interface, TDS 7.4, program name, version 16.0
        w.B(&HAD) : w.U16(10 + nome.Length * 2)
        w.B(1) : w.Write(New Byte() {&H74, 0, 0, 4}) : w.BVarchar(nome) : w.Write(New Byte() {16, 0, 0, 0})
        EnvChange(4, tamanhoPacote.ToString(), "4096")
        Done(&HFD, 0, 0, 0)
    End Sub

    Private Sub Lote(d As Byte())
        Dim inicio = BitConverter.ToInt32(d, 0)                   ' skip ALL_HEADERS
        Dim texto = Encoding.Unicode.GetString(d, inicio, d.Length - inicio).Trim().TrimEnd(";"c).TrimEnd()
        Dim c As New Chamada With {.Procedimento = texto}
        servidor.Registrar(c)
        ' SQL Server would run the batch text. Here only a bare procedure name is answered from
        ' the canned results, and any other batch, such as SELECT 1, gets an empty done with no
        ' rows.
        If Identificador.IsMatch(texto) Then Responder(c, Nothing, False, False) Else Done(&HFD, 0, 0, 0)
    End Sub

    Private Sub Rpc(d As Byte())
        Dim r As New BinaryReader(New MemoryStream(d))
        r.BaseStream.Position = BitConverter.ToInt32(d, 0)        ' skip ALL_HEADERS
        Do
            Dim c As New Chamada, n As Integer = r.ReadUInt16()
            If n = &HFFFF Then
                Dim id As Integer = r.ReadUInt16()
                c.Procedimento = If(id < ProcIds.Length, ProcIds(id), "procid " & id)
            Else
                c.Procedimento = Encoding.Unicode.GetString(r.ReadBytes(n * 2))
            End If
            r.ReadUInt16()                                        ' option flags
            Dim tipos As New List(Of TipoTds)
            Do While r.BaseStream.Position < d.Length AndAlso Not {&HFF, &HFE, &H80}.Contains(d(CInt(r.BaseStream.Position)))
                Dim p As New Parametro With {.Nome = r.LerBVarchar()}
                Dim estado = r.ReadByte()
                p.Saida = (estado And 1) <> 0                         ' fByRefValue
                Dim t = TipoTds.Ler(r)
                p.Valor = t.LerValor(r)
                p.Linhas = TryCast(p.Valor, DataTable)
                ' fDefaultValue, sent for a value of Nothing: SQL Server takes the parameter as not supplied
                If (estado And 2) = 0 OrElse p.Saida Then c.Parametros.Add(p) : tipos.Add(t)
            Loop
            servidor.Registrar(c)
            Dim mais = r.BaseStream.Position < d.Length
            Responder(c, tipos, True, mais)
            If Not mais Then Exit Do
            r.ReadByte()                                          ' batch separator
        Loop
    End Sub

    Private Sub GerirTransacao(d As Byte())
        Dim r As New BinaryReader(New MemoryStream(d))
        r.BaseStream.Position = BitConverter.ToInt32(d, 0)        ' skip ALL_HEADERS
        Dim pedido = r.ReadUInt16()
        If pedido = 5 Then                                        ' TM_BEGIN_XACT
            Iniciar()
        ElseIf pedido = 7 OrElse pedido = 8 Then                  ' TM_COMMIT_XACT, TM_ROLLBACK_XACT: name, flags (1 = begin a new one)
            r.LerBVarchar()
            Dim nova = r.BaseStream.Position < d.Length AndAlso (r.ReadByte() And 1) <> 0
            ' Unlike SQL Server, commit and rollback only send the change notice. No data is kept
            ' or restored, since nothing here writes any.
            EnvChange(If(pedido = 7, 9, 10), New Byte() {}, BitConverter.GetBytes(transacao))
            transacao = 0
            If nova Then Iniciar()
        End If
        Done(&HFD, 0, 0, 0)
    End Sub

    Private Sub Iniciar()
        transacao = servidor.NovaTransacao()
        EnvChange(8, BitConverter.GetBytes(transacao), New Byte() {})
    End Sub

    ''' <summary>Answers a call from the procedure's DataSet: result sets, output parameters, done count.</summary>
    Private Sub Responder(c As Chamada, tipos As List(Of TipoTds), rpc As Boolean, mais As Boolean)
        Dim total As Long = 0
        Dim primeiros As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        ' Results come from a canned DataSet for each procedure name instead of from running a
        ' procedure, and Passa keeps only the rows whose columns match input parameters of the
        ' same name.
        Dim ds = servidor.Resposta(c.Procedimento)
        If ds IsNot Nothing Then
            SyncLock ds
                For Each t As DataTable In ds.Tables
                    If t.Columns.Count = 0 Then Continue For
                    Dim linhas = t.Rows.Cast(Of DataRow).Where(Function(l) l.RowState <> DataRowState.Deleted AndAlso Passa(l, c)).ToList()
                    Dim colunas = t.Columns.Cast(Of DataColumn).Select(AddressOf TipoTds.DeColuna).ToList()
                    w.B(&H81) : w.U16(colunas.Count)                 ' COLMETADATA
                    For i = 0 To colunas.Count - 1
                        w.Write(0) : w.U16(&H9) : colunas(i).Escrever(w) : w.BVarchar(t.Columns(i).ColumnName)
                    Next
                    For Each l In linhas
                        w.B(&HD1)                                     ' ROW
                        For i = 0 To colunas.Count - 1 : colunas(i).EscreverValor(w, l(i)) : Next
                    Next
                    For Each col As DataColumn In t.Columns
                        If linhas.Count > 0 AndAlso Not primeiros.ContainsKey(col.ColumnName) Then primeiros(col.ColumnName) = linhas(0)(col)
                    Next
                    Done(&HFF, &H11, &HC1, linhas.Count)              ' DONEINPROC (more, count) after a SELECT
                    total += linhas.Count
                Next
            End SyncLock
        End If
        If Not rpc Then Done(&HFD, &H10, 0, total) : Return
        ' The return status is always 0, whatever the call.
        w.B(&H79) : w.Write(0)                                    ' RETURNSTATUS 0
        For i = 0 To c.Parametros.Count - 1
            Dim p = c.Parametros(i), v As Object = Nothing
            If Not p.Saida Then Continue For
            ' Output parameters are not computed as in SQL Server. One named @Total takes the
            ' Total cell of the first row of the first table that returned rows; with no such
            ' cell, its own input value comes back.
            If Not primeiros.TryGetValue(p.Nome.TrimStart("@"c), v) Then v = p.Valor
            w.B(&HAC) : w.U16(i) : w.BVarchar(p.Nome) : w.B(1) : w.Write(0) : w.U16(0)   ' RETURNVALUE
            tipos(i).Escrever(w) : tipos(i).EscreverValor(w, v)
        Next
        Done(&HFE, &H10 Or If(mais, 1, 0), 0, total)              ' DONEPROC carries the done count
    End Sub

    ''' <summary>Keeps a row when every named input parameter that names a column equals that cell.</summary>
    Private Shared Function Passa(l As DataRow, c As Chamada) As Boolean
        For Each p In c.Parametros
            If p.Saida OrElse p.Linhas IsNot Nothing OrElse p.Nome = "" Then Continue For
            Dim col = l.Table.Columns(p.Nome.TrimStart("@"c))
            If col IsNot Nothing AndAlso Not Formato.Igual(l(col), p.Valor, col.DataType) Then Return False
        Next
        Return True
    End Function

    Private Sub EnvChange(tipo As Integer, novo As String, antigo As String)
        w.B(&HE3) : w.U16(3 + (novo.Length + antigo.Length) * 2)
        w.B(tipo) : w.BVarchar(novo) : w.BVarchar(antigo)
    End Sub

    Private Sub EnvChange(tipo As Integer, novo As Byte(), antigo As Byte())
        w.B(&HE3) : w.U16(3 + novo.Length + antigo.Length)
        w.B(tipo) : w.B(novo.Length) : w.Write(novo) : w.B(antigo.Length) : w.Write(antigo)
    End Sub

    Private Sub Done(token As Integer, estado As Integer, comando As Integer, linhas As Long)
        w.B(token) : w.U16(estado) : w.U16(comando) : w.Write(linhas)
    End Sub

    Private Sub Erro(mensagem As String)
        mensagem = "Stand-in SQL Server: " & If(mensagem, "error")
        If mensagem.Length > 2000 Then mensagem = mensagem.Substring(0, 2000)
        Dim nome = "stand-in"
        w.B(&HAA) : w.U16(4 + 1 + 1 + 2 + mensagem.Length * 2 + 1 + nome.Length * 2 + 1 + 4)
        ' Every failure carries number 50000 and class 16, not SQL Server's own error numbers.
        w.Write(50000) : w.B(1) : w.B(16)                         ' number, state, class
        w.U16(mensagem.Length) : w.Write(Encoding.Unicode.GetBytes(mensagem))
        w.BVarchar(nome) : w.BVarchar("") : w.Write(1)            ' server, procedure, line
        Done(&HFD, 2, 0, 0)
    End Sub
End Class
