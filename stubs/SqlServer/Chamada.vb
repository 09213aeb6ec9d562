' Stand-in for SQL Server (a host program not rebuilt here): the record of one call and its parameters.
Imports System.Globalization
Imports System.Linq

' The root namespace (SqlServer) is the namespace of every type here.

''' <summary>One call received by the stand-in: a procedure (RPC or batch text) and its parameters.</summary>
Public Class Chamada
    Public Property Procedimento As String
    Public Property Parametros As New List(Of Parametro)

    ''' <summary>Value of the parameter with that name ("@" optional, case ignored); Nothing if absent.</summary>
    Public Function Valor(nome As String) As Object
        Dim procurado = If(nome, "").TrimStart("@"c)
        Dim p = Parametros.FirstOrDefault(Function(x) String.Equals(x.Nome.TrimStart("@"c), procurado, StringComparison.OrdinalIgnoreCase))
        Return If(p Is Nothing, Nothing, p.Valor)
    End Function

    Public Overrides Function ToString() As String
        Dim partes = Parametros.Select(Function(p) If(p.Nome = "", "", p.Nome & "=") & Formato.Literal(p.Valor) & If(p.Saida, " OUTPUT", ""))
        Return Procedimento & If(Parametros.Count > 0, " " & String.Join(", ", partes), "")
    End Function
End Class

Public Class Parametro
    ''' <summary>As sent, e.g. "@Pais" ("" for an unnamed parameter).</summary>
    Public Property Nome As String = ""
    ''' <summary>DBNull.Value for NULL; for a table-valued parameter the same DataTable as Linhas.</summary>
    Public Property Valor As Object = DBNull.Value
    ''' <summary>Output (by-reference) parameter.</summary>
    Public Property Saida As Boolean
    ''' <summary>Rows of a table-valued parameter, else Nothing.</summary>
    Public Property Linhas As DataTable
End Class

''' <summary>Text forms of values: invariant text for comparisons, SQL-like literals for printing.</summary>
Friend Module Formato
    Public Function Texto(v As Object) As String
        If v Is Nothing OrElse IsDBNull(v) Then Return ""
        If TypeOf v Is String Then Return CStr(v)
        If TypeOf v Is Decimal Then Return CDec(v).ToString("0.############################", CultureInfo.InvariantCulture)
        If TypeOf v Is DateTime Then Return CDate(v).ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF", CultureInfo.InvariantCulture)
        If TypeOf v Is DateTimeOffset Then Return CType(v, DateTimeOffset).ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF zzz", CultureInfo.InvariantCulture)
        If TypeOf v Is Byte() Then Return "0x" & Convert.ToHexString(CType(v, Byte()))
        If TypeOf v Is IFormattable Then Return CType(v, IFormattable).ToString(Nothing, CultureInfo.InvariantCulture)
        Return v.ToString()
    End Function

    Public Function Literal(v As Object) As String
        If v Is Nothing OrElse IsDBNull(v) Then Return "NULL"
        If TypeOf v Is DataTable Then Return $"<table of {CType(v, DataTable).Rows.Count} rows>"
        If TypeOf v Is Boolean Then Return If(CBool(v), "1", "0")
        If TypeOf v Is String OrElse TypeOf v Is Char OrElse TypeOf v Is DateTime OrElse TypeOf v Is Guid OrElse
           TypeOf v Is TimeSpan OrElse TypeOf v Is DateTimeOffset Then Return "'" & Texto(v).Replace("'", "''") & "'"
        Return Texto(v)
    End Function

    ''' <summary>Does a cell equal a parameter value? Compared as text of the column's type, case ignored.</summary>
    Public Function Igual(celula As Object, valor As Object, tipo As Type) As Boolean
        If valor Is Nothing OrElse IsDBNull(valor) Then Return IsDBNull(celula)
        If IsDBNull(celula) Then Return False
        If tipo IsNot GetType(String) AndAlso tipo IsNot GetType(Object) Then
            Try
                If tipo Is GetType(Guid) AndAlso TypeOf valor Is String Then valor = Guid.Parse(CStr(valor))
                valor = Convert.ChangeType(valor, tipo, CultureInfo.InvariantCulture)
            Catch
            End Try
        End If
        Return String.Equals(Texto(celula), Texto(valor), StringComparison.OrdinalIgnoreCase)
    End Function
End Module
