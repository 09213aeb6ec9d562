' Stand-in for SQL Server (a host program not rebuilt here): TDS data types (TYPE_INFO) and their values on the wire.
Imports System.Globalization
Imports System.IO
Imports System.Linq
Imports System.Numerics
Imports System.Runtime.CompilerServices
Imports System.Text

''' <summary>One TYPE_INFO: the type byte and its length, precision, scale and collation.</summary>
Friend Class TipoTds
    Public Tipo As Byte
    Public Tamanho As Integer          ' maximum length in bytes; &HFFFF for the MAX (PLP) types
    Public Precisao As Byte
    Public Escala As Byte
    Public Colacao As Byte()
    Public NomeTvp As String

    ' SQL_Latin1_General_CP1_CI_AS
    Public Shared ReadOnly ColacaoPadrao As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Shared ReadOnly Dia0 As New DateTime(1, 1, 1), Dia1900 As New DateTime(1900, 1, 1)

    Public Sub New(tipo As Byte, Optional tamanho As Integer = 0, Optional precisao As Byte = 0, Optional escala As Byte = 0)
        Me.Tipo = tipo : Me.Tamanho = tamanho : Me.Precisao = precisao : Me.Escala = escala
    End Sub

    Private Shared Function TamanhoFixo(tipo As Byte) As Integer
        Select Case tipo
            Case &H30, &H32 : Return 1                     ' INT1, BIT
            Case &H34 : Return 2                           ' INT2
            Case &H38, &H3A, &H3B, &H7A : Return 4         ' INT4, DATETIM4, FLT4, MONEY4
            Case &H7F, &H3C, &H3D, &H3E : Return 8         ' INT8, MONEY, DATETIME, FLT8
            Case &H1F : Return 0                           ' NULL
            Case Else : Return -1
        End Select
    End Function

    Private ReadOnly Property Unicode As Boolean
        Get
            Return Tipo = &HE7 OrElse Tipo = &HEF OrElse Tipo = &H63 OrElse Tipo = &HF1
        End Get
    End Property
    Private ReadOnly Property ComColacao As Boolean
        Get
            Return Tipo = &HA7 OrElse Tipo = &HAF OrElse Tipo = &HE7 OrElse Tipo = &HEF OrElse Tipo = &H23 OrElse Tipo = &H63
        End Get
    End Property
    Private ReadOnly Property TamanhoCurto As Boolean    ' USHORT length: BIGVARBIN, BIGBINARY, BIGVARCHAR, BIGCHAR, NVARCHAR, NCHAR
        Get
            Return Tipo = &HA5 OrElse Tipo = &HAD OrElse Tipo = &HA7 OrElse Tipo = &HAF OrElse Tipo = &HE7 OrElse Tipo = &HEF
        End Get
    End Property
    Private ReadOnly Property Longo As Boolean          ' LONGLEN: IMAGE, TEXT, NTEXT
        Get
            Return Tipo = &H22 OrElse Tipo = &H23 OrElse Tipo = &H63
        End Get
    End Property
    Private ReadOnly Property Plp As Boolean
        Get
            Return Tipo = &HF1 OrElse (TamanhoCurto AndAlso Tamanho = &HFFFF)
        End Get
    End Property
    Private Shared Function BytesDeHora(escala As Integer) As Integer
        Return If(escala <= 2, 3, If(escala <= 4, 4, 5))
    End Function

    ' ---------- TYPE_INFO ----------

    Public Shared Function Ler(r As BinaryReader) As TipoTds
        Dim t As New TipoTds(r.ReadByte())
        Select Case t.Tipo
            Case &H26, &H68, &H6D, &H6E, &H6F, &H24 : t.Tamanho = r.ReadByte()   ' INTN BITN FLTN MONEYN DATETIMN GUID
            Case &H6A, &H6C, &H37, &H3F : t.Tamanho = r.ReadByte() : t.Precisao = r.ReadByte() : t.Escala = r.ReadByte()
            Case &H28                                                               ' DATEN
            Case &H29, &H2A, &H2B : t.Escala = r.ReadByte()                         ' TIMEN DATETIME2N DATETIMEOFFSETN
            Case &HF1                                                               ' XML
                If r.ReadByte() = 1 Then r.LerBVarchar() : r.LerBVarchar() : r.ReadBytes(r.ReadUInt16() * 2)
            Case &HF3                                                               ' TVP
                r.LerBVarchar() : r.LerBVarchar() : t.NomeTvp = r.LerBVarchar()
            Case Else
                If TamanhoFixo(t.Tipo) >= 0 Then
                    t.Tamanho = TamanhoFixo(t.Tipo)
                ElseIf t.TamanhoCurto Then
                    t.Tamanho = r.ReadUInt16()
                ElseIf t.Longo Then
                    t.Tamanho = r.ReadInt32()
                Else
                    ' Any type byte not handled above, such as sql_variant or a CLR user-defined
                    ' type, throws in this stub, while SQL Server accepts those types.
                    Throw New NotSupportedException($"data type 0x{t.Tipo:X2} is not supported by the stand-in")
                End If
                If t.ComColacao Then t.Colacao = r.ReadBytes(5)
        End Select
        Return t
    End Function

    Public Sub Escrever(w As BinaryWriter)
        w.B(Tipo)
        Select Case Tipo
            Case &H26, &H68, &H6D, &H6E, &H6F, &H24 : w.B(Tamanho)
            Case &H6A, &H6C, &H37, &H3F : w.B(Tamanho) : w.B(Precisao) : w.B(Escala)
            Case &H29, &H2A, &H2B : w.B(Escala)
            ' Always sends XML as untyped, with no schema collection, whereas SQL Server describes
            ' a typed XML column's schema collection in this TYPE_INFO.
            Case &HF1 : w.B(0)
            Case Else
                If TamanhoCurto Then w.U16(Tamanho)
                If Longo Then w.Write(Tamanho)
                ' Result columns built by DeColuna carry no collation of their own and so always
                ' go out with the fixed default, whereas SQL Server sends each column's own
                ' collation.
                If ComColacao Then w.Write(If(Colacao, ColacaoPadrao))
        End Select
    End Sub

    ''' <summary>The TYPE_INFO of a result column, keeping the DataColumn's type.</summary>
    Public Shared Function DeColuna(col As DataColumn) As TipoTds
        Dim t = col.DataType
        Select Case Type.GetTypeCode(t)
            Case TypeCode.Boolean : Return New TipoTds(&H68, 1)
            Case TypeCode.Byte : Return New TipoTds(&H26, 1)
            Case TypeCode.Int16, TypeCode.SByte : Return New TipoTds(&H26, 2)
            Case TypeCode.Int32, TypeCode.UInt16 : Return New TipoTds(&H26, 4)
            Case TypeCode.Int64, TypeCode.UInt32 : Return New TipoTds(&H26, 8)
            Case TypeCode.Double : Return New TipoTds(&H6D, 8)
            Case TypeCode.Single : Return New TipoTds(&H6D, 4)
            ' A DateTime column always goes out as datetime2(7), so a client sees that type even
            ' where SQL Server would report datetime, smalldatetime or date.
            Case TypeCode.DateTime : Return New TipoTds(&H2A, 0, 0, 7)
            Case TypeCode.Decimal, TypeCode.UInt64
                ' scale: the largest among the values, leaving room for their integral digits within precision 38
                Dim escala = 0, inteiros = 1
                For Each linha As DataRow In col.Table.Rows
                    If IsDBNull(linha(col)) Then Continue For
                    Dim d = Convert.ToDecimal(linha(col))
                    escala = Math.Max(escala, (Decimal.GetBits(d)(3) >> 16) And &HFF)
                    inteiros = Math.Max(inteiros, Math.Truncate(Math.Abs(d)).ToString(CultureInfo.InvariantCulture).Length)
                Next
                Return New TipoTds(&H6A, 17, 38, CByte(Math.Min(escala, 38 - inteiros)))
        End Select
        If t Is GetType(Guid) Then Return New TipoTds(&H24, 16)
        If t Is GetType(Byte()) Then Return New TipoTds(&HA5, &HFFFF)
        If t Is GetType(TimeSpan) Then Return New TipoTds(&H29, 0, 0, 7)
        If t Is GetType(DateTimeOffset) Then Return New TipoTds(&H2B, 0, 0, 7)
        ' strings and anything else: NVARCHAR(4000), or NVARCHAR(MAX) when a value is longer
        Dim longa = col.Table.Rows.Cast(Of DataRow).Any(Function(l) Formato.Texto(l(col)).Length > 4000)
        Return New TipoTds(&HE7, If(longa, &HFFFF, 8000))
    End Function

    ''' <summary>The .NET type of this TDS type (columns of a table-valued parameter).</summary>
    Public Function TipoNet() As Type
        Select Case Tipo
            Case &H30 : Return GetType(Byte)
            Case &H34 : Return GetType(Short)
            Case &H38 : Return GetType(Integer)
            Case &H7F : Return GetType(Long)
            Case &H26 : Return If(Tamanho = 1, GetType(Byte), If(Tamanho = 2, GetType(Short), If(Tamanho = 4, GetType(Integer), GetType(Long))))
            Case &H32, &H68 : Return GetType(Boolean)
            Case &H6A, &H6C, &H37, &H3F, &H3C, &H7A, &H6E : Return GetType(Decimal)
            Case &H3B : Return GetType(Single)
            Case &H3E : Return GetType(Double)
            Case &H6D : Return If(Tamanho = 4, GetType(Single), GetType(Double))
            Case &H3A, &H3D, &H6F, &H28, &H2A : Return GetType(DateTime)
            Case &H29 : Return GetType(TimeSpan)
            Case &H2B : Return GetType(DateTimeOffset)
            Case &H24 : Return GetType(Guid)
            Case &HA5, &HAD, &H22 : Return GetType(Byte())
            Case Else : Return GetType(String)
        End Select
    End Function

    ' ---------- values ----------

    Public Function LerValor(r As BinaryReader) As Object
        If Tipo = &HF3 Then Return LerTvp(r)
        Dim b As Byte()
        If TamanhoFixo(Tipo) >= 0 Then
            b = r.ReadBytes(TamanhoFixo(Tipo))
            If Tipo = &H1F Then Return DBNull.Value
        ElseIf Plp Then
            b = LerPlp(r)
        ElseIf TamanhoCurto Then
            Dim n = r.ReadUInt16()
            b = If(n = &HFFFF, Nothing, r.ReadBytes(n))
        ElseIf Longo Then
            Dim n = r.ReadInt32()
            b = If(n < 0, Nothing, r.ReadBytes(n))
        Else
            Dim n = r.ReadByte()
            b = If(n = 0, Nothing, r.ReadBytes(n))
        End If
        Return If(b Is Nothing, DBNull.Value, Decodificar(b))
    End Function

    Private Shared Function LerPlp(r As BinaryReader) As Byte()
        If r.ReadUInt64() = ULong.MaxValue Then Return Nothing
        Dim ms As New MemoryStream()
        Do
            Dim n = r.ReadInt32()
            If n = 0 Then Return ms.ToArray()
            ms.Write(r.ReadBytes(n))
        Loop
    End Function

    Private Shared Function Inteiro(b As Byte(), inicio As Integer, n As Integer) As Long
        Dim v As Long = 0
        For i = n - 1 To 0 Step -1 : v = (v << 8) Or b(inicio + i) : Next
        Return v
    End Function

    Private Function Decodificar(b As Byte()) As Object
        Select Case Tipo
            Case &H30, &H34, &H38, &H7F, &H26
                Select Case b.Length
                    Case 1 : Return b(0)
                    Case 2 : Return BitConverter.ToInt16(b, 0)
                    Case 4 : Return BitConverter.ToInt32(b, 0)
                    Case Else : Return BitConverter.ToInt64(b, 0)
                End Select
            Case &H32, &H68 : Return b(0) <> 0
            Case &H3B, &H3E, &H6D : Return If(b.Length = 4, CObj(BitConverter.ToSingle(b, 0)), BitConverter.ToDouble(b, 0))
            Case &H3C, &H7A, &H6E
                If b.Length = 4 Then Return BitConverter.ToInt32(b, 0) / 10000D
                Return ((CLng(BitConverter.ToInt32(b, 0)) << 32) Or BitConverter.ToUInt32(b, 4)) / 10000D
            Case &H3A, &H3D, &H6F
                If b.Length = 4 Then Return Dia1900.AddDays(BitConverter.ToUInt16(b, 0)).AddMinutes(BitConverter.ToUInt16(b, 2))
                Return Dia1900.AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(Math.Floor(BitConverter.ToUInt32(b, 4) / 0.3 + 0.5))
            Case &H6A, &H6C, &H37, &H3F
                Dim m As New BigInteger(b.Skip(1).Concat({CByte(0)}).ToArray())
                If b(0) = 0 Then m = -m
                Return ParaDecimal(m, Escala)
            Case &H28 : Return Dia0.AddDays(Inteiro(b, 0, 3))
            Case &H29 : Return New TimeSpan(Inteiro(b, 0, b.Length) * CLng(10 ^ (7 - Escala)))
            Case &H2A : Return Dia0.AddDays(Inteiro(b, b.Length - 3, 3)).AddTicks(Inteiro(b, 0, b.Length - 3) * CLng(10 ^ (7 - Escala)))
            Case &H2B
                Dim n = b.Length - 5, minutos = BitConverter.ToInt16(b, b.Length - 2)
                Dim utc = Dia0.AddDays(Inteiro(b, n, 3)).AddTicks(Inteiro(b, 0, n) * CLng(10 ^ (7 - Escala)))
                Return New DateTimeOffset(utc.AddMinutes(minutos), TimeSpan.FromMinutes(minutos))
            Case &H24 : Return New Guid(b)
            Case &HA5, &HAD, &H22 : Return b
            Case Else
                ' Non-Unicode text is decoded as Latin-1 whatever collation was sent, whereas SQL
                ' Server uses the code page of the value's collation.
                Return If(Unicode, Encoding.Unicode, Encoding.Latin1).GetString(b).TrimStart(ChrW(&HFEFF))
        End Select
    End Function

    Private Shared Function ParaDecimal(m As BigInteger, escala As Integer) As Object
        Dim abs = BigInteger.Abs(m)
        If escala <= 28 AndAlso abs < BigInteger.One << 96 Then
            Dim bs = abs.ToByteArray()
            Array.Resize(bs, 13)
            Return New Decimal(BitConverter.ToInt32(bs, 0), BitConverter.ToInt32(bs, 4), BitConverter.ToInt32(bs, 8), m.Sign < 0, CByte(escala))
        End If
        ' A mantissa of 96 bits or more, or a scale above 28, passes through Double here, so
        ' digits are lost, whereas SQL Server keeps all 38 digits of a decimal.
        Return CDec(CDbl(m) / 10 ^ escala)
    End Function

    ''' <summary>Mantissa of a decimal at the given scale (rounded).</summary>
    Private Shared Function Mantissa(d As Decimal, escala As Integer) As BigInteger
        d = Decimal.Round(d, Math.Min(escala, 28))
        Dim bits = Decimal.GetBits(d)
        Dim m = (New BigInteger(bits(2) And &HFFFFFFFFL) << 64) + (New BigInteger(bits(1) And &HFFFFFFFFL) << 32) + New BigInteger(bits(0) And &HFFFFFFFFL)
        m *= BigInteger.Pow(10, Math.Max(0, escala - ((bits(3) >> 16) And &HFF)))
        Return If(bits(3) < 0, -m, m)
    End Function

    ''' <summary>Writes a value in this type; a value that cannot be converted to it is sent as NULL.</summary>
    Public Sub EscreverValor(w As BinaryWriter, v As Object)
        Dim b As Byte() = Nothing
        If v IsNot Nothing AndAlso Not IsDBNull(v) Then
            Try
                b = Codificar(v)
            Catch
                b = Nothing
            End Try
        End If
        If TamanhoFixo(Tipo) >= 0 Then
            w.Write(If(b, New Byte(TamanhoFixo(Tipo) - 1) {}))   ' fixed-length types have no NULL
        ElseIf Plp Then
            If b Is Nothing Then w.Write(ULong.MaxValue) : Return
            w.Write(CULng(b.Length))
            If b.Length > 0 Then w.Write(b.Length) : w.Write(b)
            w.Write(0)
        ElseIf TamanhoCurto Then
            If b Is Nothing Then w.U16(&HFFFF) : Return
            If b.Length > Tamanho Then Array.Resize(b, Tamanho)
            w.U16(b.Length) : w.Write(b)
        ElseIf Longo Then                    ' as in a ROW: text pointer, timestamp, length, data
            If b Is Nothing Then w.B(0) : Return
            w.B(16) : w.Write(New Byte(23) {}) : w.Write(b.Length) : w.Write(b)
        Else
            If b Is Nothing Then w.B(0) : Return
            w.B(b.Length) : w.Write(b)
        End If
    End Sub

    Private Function Codificar(v As Object) As Byte()
        Dim inv = CultureInfo.InvariantCulture
        Select Case Tipo
            Case &H30, &H34, &H38, &H7F, &H26
                Return BitConverter.GetBytes(Convert.ToInt64(v, inv)).Take(If(Tamanho = 0, TamanhoFixo(Tipo), Tamanho)).ToArray()
            Case &H32, &H68 : Return {CByte(If(Convert.ToBoolean(v, inv), 1, 0))}
            Case &H3B : Return BitConverter.GetBytes(Convert.ToSingle(v, inv))
            Case &H3E : Return BitConverter.GetBytes(Convert.ToDouble(v, inv))
            Case &H6D : Return If(Tamanho = 4, BitConverter.GetBytes(Convert.ToSingle(v, inv)), BitConverter.GetBytes(Convert.ToDouble(v, inv)))
            Case &H3C, &H7A, &H6E
                Dim x = CLng(Math.Round(Convert.ToDecimal(v, inv) * 10000D))
                If Tipo = &H7A OrElse Tamanho = 4 Then Return BitConverter.GetBytes(CInt(x))
                Return BitConverter.GetBytes(CInt(x >> 32)).Concat(BitConverter.GetBytes(CUInt(x And &HFFFFFFFFL))).ToArray()
            Case &H3A, &H3D, &H6F
                Dim d = Data(v)
                Dim dias = (d.Date - Dia1900).Days
                If Tipo = &H3A OrElse Tamanho = 4 Then
                    Return BitConverter.GetBytes(CUShort(dias)).Concat(BitConverter.GetBytes(CUShort(Math.Round(d.TimeOfDay.TotalMinutes)))).ToArray()
                End If
                Dim t300 = CLng(Math.Round(d.TimeOfDay.Ticks * 300.0 / TimeSpan.TicksPerSecond))
                If t300 >= 300L * 86400 Then dias += 1 : t300 = 0
                Return BitConverter.GetBytes(dias).Concat(BitConverter.GetBytes(CUInt(t300))).ToArray()
            Case &H6A, &H6C, &H37, &H3F
                Dim m = Mantissa(Convert.ToDecimal(v, inv), Escala)
                Dim bs = BigInteger.Abs(m).ToByteArray()
                Array.Resize(bs, Tamanho - 1)
                Return {CByte(If(m.Sign < 0, 0, 1))}.Concat(bs).ToArray()
            Case &H28 : Return Pequeno((Data(v).Date - Dia0).Days, 3)
            Case &H29
                Dim ticks = If(TypeOf v Is TimeSpan, CType(v, TimeSpan).Ticks, Data(v).TimeOfDay.Ticks)
                ticks = ((ticks Mod TimeSpan.TicksPerDay) + TimeSpan.TicksPerDay) Mod TimeSpan.TicksPerDay
                Return Pequeno(ticks \ CLng(10 ^ (7 - Escala)), BytesDeHora(Escala))
            Case &H2A
                Dim d = Data(v)
                Return Pequeno(d.TimeOfDay.Ticks \ CLng(10 ^ (7 - Escala)), BytesDeHora(Escala)).Concat(Pequeno((d.Date - Dia0).Days, 3)).ToArray()
            Case &H2B
                Dim o = If(TypeOf v Is DateTimeOffset, CType(v, DateTimeOffset), New DateTimeOffset(DateTime.SpecifyKind(Data(v), DateTimeKind.Unspecified), TimeSpan.Zero))
                Dim u = o.UtcDateTime
                Return Pequeno(u.TimeOfDay.Ticks \ CLng(10 ^ (7 - Escala)), BytesDeHora(Escala)).Concat(Pequeno((u.Date - Dia0).Days, 3)) _
                    .Concat(BitConverter.GetBytes(CShort(o.Offset.TotalMinutes))).ToArray()
            Case &H24
                If TypeOf v Is Guid Then Return CType(v, Guid).ToByteArray()
                If TypeOf v Is Byte() Then Return CType(v, Byte())
                Return Guid.Parse(Formato.Texto(v)).ToByteArray()
            Case &HA5, &HAD, &H22
                If TypeOf v Is Byte() Then Return CType(v, Byte())
                If TypeOf v Is Guid Then Return CType(v, Guid).ToByteArray()
                Return Encoding.UTF8.GetBytes(Formato.Texto(v))
            Case Else
                Return If(Unicode, Encoding.Unicode, Encoding.Latin1).GetBytes(Formato.Texto(v))
        End Select
    End Function

    Private Shared Function Data(v As Object) As DateTime
        If TypeOf v Is DateTimeOffset Then Return CType(v, DateTimeOffset).DateTime
        Return Convert.ToDateTime(v, CultureInfo.InvariantCulture)
    End Function

    Private Shared Function Pequeno(v As Long, n As Integer) As Byte()
        Return BitConverter.GetBytes(v).Take(n).ToArray()
    End Function

    ' ---------- table-valued parameters ----------

    Private Function LerTvp(r As BinaryReader) As DataTable
        Dim tabela As New DataTable(If(NomeTvp, ""))
        Dim colunas As New List(Of TipoTds), padrao As New List(Of Boolean)
        Dim n As Integer = r.ReadUInt16()
        If n = &HFFFF Then n = 0                                  ' TVP_NULL_TOKEN
        For i = 1 To n
            r.ReadUInt32()                                        ' user type
            Dim flags = r.ReadUInt16()
            Dim t = Ler(r)
            Dim nome = r.LerBVarchar()
            ' SQL Server fills a column flagged fDefault from the table type's default, while this
            ' stub leaves it DBNull.
            colunas.Add(t) : padrao.Add((flags And &H200) <> 0)   ' fDefault: no value sent in the rows
            tabela.Columns.Add(If(nome = "" OrElse tabela.Columns.Contains(nome), "Column" & i, nome), t.TipoNet())
        Next
        Do                                                        ' optional metadata tokens, up to TVP_END
            Select Case r.ReadByte()
                Case &H10 : r.ReadBytes(r.ReadUInt16() * 3)       ' TVP_ORDER_UNIQUE
                Case &H11 : r.ReadBytes(r.ReadUInt16() * 2)       ' TVP_COLUMN_ORDERING
                Case Else : Exit Do
            End Select
        Loop
        Do While r.ReadByte() = 1                                 ' TVP_ROW ... TVP_END
            Dim valores(n - 1) As Object
            For i = 0 To n - 1
                valores(i) = If(padrao(i), DBNull.Value, colunas(i).LerValor(r))
            Next
            tabela.Rows.Add(valores)
        Loop
        Return tabela
    End Function
End Class

''' <summary>Small helpers to read and write TDS primitives.</summary>
Friend Module Fluxo
    <Extension> Public Sub B(w As BinaryWriter, v As Integer)
        w.Write(CByte(v And &HFF))
    End Sub
    <Extension> Public Sub U16(w As BinaryWriter, v As Integer)
        w.Write(CUShort(v And &HFFFF))
    End Sub
    <Extension> Public Sub BVarchar(w As BinaryWriter, s As String)
        s = If(s, "")
        If s.Length > 255 Then s = s.Substring(0, 255)
        w.B(s.Length) : w.Write(Encoding.Unicode.GetBytes(s))
    End Sub
    <Extension> Public Function LerBVarchar(r As BinaryReader) As String
        Return Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
    End Function
End Module
