Imports System.IO
Imports DAL

Public Class DALConnTests
    ''' <summary>
    ''' Target type for the mapping checks. The nullable Decimal and the enum show how nulls and
    ''' Integer columns convert.
    ''' </summary>
    Public Class Registo
        Public Property Codigo As Integer
        Public Property Nome As String
        Public Property Valor As Decimal?
        Public Property Tipo As DayOfWeek
    End Class

    ''' <summary>
    ''' The prefixed columns match Registo after the "x_" is stripped. The unprefixed Codigo column
    ''' is Int64 rather than Integer, so it is never copied. The second row is null in every x_
    ''' column except x_Codigo.
    ''' </summary>
    Private Shared Function Tabela() As DataTable
        Dim t As New DataTable()
        t.Columns.Add("x_Codigo", GetType(Integer))
        t.Columns.Add("x_Nome", GetType(String))
        t.Columns.Add("x_Valor", GetType(Decimal))
        t.Columns.Add("Codigo", GetType(Long))
        t.Columns.Add("x_Tipo", GetType(Integer))
        t.Rows.Add(7, "Lisboa", 1.5D, 99L, 2)
        t.Rows.Add(8, DBNull.Value, DBNull.Value, 98L, DBNull.Value)
        Return t
    End Function

    <Fact>
    Public Sub MapeiaLinhasComPrefixo_SoColunasDoMesmoTipo()
        Dim lista = DALConn.getLista(Of Registo)(Tabela(), "x_")
        Assert.Equal(2, lista.Count)
        Assert.Equal(7, lista(0).Codigo)
        Assert.Equal("Lisboa", lista(0).Nome)
        Assert.Equal(1.5D, lista(0).Valor)
        Assert.Null(lista(1).Nome)
        Assert.Null(lista(1).Valor)
        ' The Integer 2 in x_Tipo becomes DayOfWeek.Tuesday. A null leaves the enum at its
        ' default, Sunday (0).
        Assert.Equal(DayOfWeek.Tuesday, lista(0).Tipo)
        Assert.Equal(DayOfWeek.Sunday, lista(1).Tipo)

        ' Without the prefix only Codigo matches by name, and its Int64 column is not copied.
        Dim ficha = DALConn.getFicha(Of Registo)(Tabela())
        Assert.Equal(0, ficha.Codigo)
        Assert.Null(ficha.Nome)
        ' A single DataRow can be mapped directly, so row 1 gives Codigo 8.
        Assert.Equal(8, DALConn.getFicha(Of Registo)(Tabela().Rows(1), "x_").Codigo)
        ' An empty table gives Nothing, and a Nothing table gives an empty list rather than an
        ' error.
        Assert.Null(DALConn.getFicha(Of Registo)(New DataTable()))
        Assert.Empty(DALConn.getLista(Of Registo)(Nothing))
    End Sub

    <Fact>
    Public Sub ValoresNulos()
        ' NullValue and NullValueString turn DBNull into Nothing. NullValueDB goes the other way
        ' and treats an empty string like Nothing.
        Assert.Null(DALConn.NullValue(DBNull.Value))
        Assert.Equal(Of Object)(5, DALConn.NullValue(5))
        Assert.Null(DALConn.NullValueString(DBNull.Value))
        Assert.Equal(Of Object)("5", DALConn.NullValueString(5))
        Assert.Equal(Of Object)(DBNull.Value, DALConn.NullValueDB(CObj(Nothing)))
        Assert.Equal(Of Object)(DBNull.Value, DALConn.NullValueDB(""))
        Assert.Equal(Of Object)(DBNull.Value, DALConn.NullValueDB(CStr(Nothing)))
        Assert.Equal(Of Object)("a", DALConn.NullValueDB("a"))
        Assert.Equal(Of Object)(3, DALConn.NullValueDB(CObj(3)))
    End Sub

    <Fact>
    Public Sub StringCnn_ApontaDefaultDB()
        ' Setting StringCnn is reflected at once in defaultDB's connection string.
        DALConn.StringCnn = "Data Source=127.0.0.1,1;Initial Catalog=Outra"
        Assert.Equal("Data Source=127.0.0.1,1;Initial Catalog=Outra", DALConn.defaultDB.ConnectionString)
    End Sub

    <Fact>
    Public Sub EscreverXML_AcrescentaLinha()
        ' A fresh temporary file name keeps runs apart, and Finally deletes the file even when the
        ' assertion fails.
        Dim ficheiro As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".xml")
        Try
            ' Each write adds the text as a new line instead of overwriting, so two writes leave
            ' two lines.
            DALConn.EscreverXML(ficheiro, "<a/>")
            DALConn.EscreverXML(ficheiro, "<b/>")
            Assert.Equal({"<a/>", "<b/>"}, File.ReadAllLines(ficheiro))
        Finally
            File.Delete(ficheiro)
        End Try
    End Sub
End Class
