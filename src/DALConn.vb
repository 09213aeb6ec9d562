' Holds the shared SQL Server connection string and Enterprise Library Database used by the
' data-access classes, plus helpers that convert between DBNull and Nothing and copy DataRow
' columns onto new objects by property name. defaultDB is assigned only inside StringCnn, so it
' stays Nothing until that property is first read or set. The getFicha and getLista helpers all
' pass each row through ToType.
Imports System.Configuration
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.IO
Imports System.Reflection
Imports System.ComponentModel

Public Class DALConn
    Private Shared _StringCnn As String
    Public Shared defaultDB As Database
    Public Shared PastaXML As String

    ''' <summary>
    ''' Reading the property loads the "PackGestConnection" entry from the configuration file once
    ''' and builds defaultDB from it. Setting it replaces both, so later defaultDB calls go to the
    ''' new database.
    ''' </summary>
    Public Shared Property StringCnn As String
        Get
            If String.IsNullOrEmpty(_StringCnn) Then
                _StringCnn = ConfigurationManager.ConnectionStrings("PackGestConnection").ConnectionString
                defaultDB = New SqlDatabase(_StringCnn)
            End If

            Return _StringCnn
        End Get
        Set(value As String)
            _StringCnn = value
            defaultDB = New SqlDatabase(value)
        End Set
    End Property

    Public Shared Function NullValue(Valor As Object) As Object
        If Valor Is DBNull.Value Then
            Return Nothing
        End If

        Return Valor
    End Function
    Public Shared Function NullValueString(Valor As Object) As Object
        If Valor Is DBNull.Value Then
            Return Nothing
        End If

        Return Valor.ToString()
    End Function

    Public Shared Function NullValueDB(Valor As Object) As Object
        If Valor Is Nothing Then
            Return DBNull.Value
        End If

        Return Valor
    End Function

    ''' <summary>
    ''' This overload is picked at compile time for String arguments. Both Nothing and an empty
    ''' string become DBNull, so "" is stored as NULL while "A" is sent unchanged.
    ''' </summary>
    Public Shared Function NullValueDB(Valor As String) As Object
        If Not String.IsNullOrEmpty(Valor) Then
            Return Valor
        Else
            Return DBNull.Value
        End If
    End Function

    ''' <summary>
    ''' A property is set only when the row has a column named Prefixo plus the property name, and
    ''' one of two things holds: the cell's runtime type equals the property type (a nullable type
    ''' is compared by its underlying type), or the property is an enum and the cell is not DBNull.
    ''' For example, with Prefixo "CP_", property Serie reads column CP_Serie. A DBNull cell's type
    ''' is DBNull, so it never matches a String property and that property keeps its default.
    ''' </summary>
    Public Shared Function ToType(Of T As New)(ByVal row As DataRow, Optional ByVal Prefixo As String = "") As T
        Dim x As New T()

        For Each prop As PropertyDescriptor In TypeDescriptor.GetProperties(x)
            If row.Table.Columns.IndexOf(Prefixo & prop.Name) >= 0 AndAlso
                    (row(Prefixo & prop.Name).[GetType]() Is (If(Nullable.GetUnderlyingType(prop.PropertyType), prop.PropertyType)) OrElse
                     prop.PropertyType.IsEnum AndAlso row(Prefixo & prop.Name) IsNot DBNull.Value) Then
                prop.SetValue(x, row(Prefixo & prop.Name))
            End If
        Next

        Return x
    End Function
    ''' <summary>
    ''' Maps only the first row. Nothing or an empty table returns Nothing.
    ''' </summary>
    Public Shared Function getFicha(Of T As New)(ByVal dados As DataTable, Optional ByVal Prefix As String = "") As T
        Dim ret As T = Nothing
        If dados IsNot Nothing Then
            For Each row As DataRow In dados.Rows
                ret = DALConn.ToType(Of T)(row, Prefix)
                Exit For
            Next
        End If

        Return ret
    End Function
    Public Shared Function getFicha(Of T As New)(ByVal dados As DataRow, Optional ByVal Prefix As String = "") As T
        Dim ret As T = Nothing
        If dados IsNot Nothing Then
            ret = DALConn.ToType(Of T)(dados, Prefix)
        End If

        Return ret
    End Function
    ''' <summary>
    ''' Maps every row in table order. Nothing returns an empty list rather than Nothing.
    ''' </summary>
    Public Shared Function getLista(Of T As New)(ByVal dados As DataTable, Optional ByVal Prefix As String = "") As List(Of T)
        Dim ret As New List(Of T)()
        If dados IsNot Nothing Then
            For Each row As DataRow In dados.Rows
                ret.Add(DALConn.ToType(Of T)(row, Prefix))
            Next
        End If
        Return ret
    End Function
    ''' <summary>
    ''' Appends the text as a new line, creating the file if it does not exist.
    ''' </summary>
    Public Shared Sub EscreverXML(Ficheiro As String, Texto As String)
        Using sw As New StreamWriter(Ficheiro, True)
            sw.WriteLine(Texto)
        End Using
    End Sub
End Class
