Imports System.IO
Imports System.Reflection
Imports DAL
Imports Microsoft.Data.Sqlite

' The old contact file: an SQLite file made here, read through stubs/VistaDB.
Public Class FichasTests
    Inherits TesteServidor
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own uniquely named temporary database file, so tests never share
    ''' data.
    ''' </summary>
    Private ReadOnly Ficheiro As String = Path.Combine(Path.GetTempPath(), $"fichas-{Guid.NewGuid():N}.db")

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Pooled SQLite connections keep the file open, and clearing the pools first lets
        ' File.Delete remove it.
        SqliteConnection.ClearAllPools()
        File.Delete(Ficheiro)
    End Sub

    Private Sub Executar(sql As String)
        Using cnn As New SqliteConnection("Data Source=" & Ficheiro), cmd As New SqliteCommand(sql, cnn)
            cnn.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ' UserData1 read by position: ID, Nome, then C2..C27 (C3 and C7 the two flags).
    Private Function Fichas() As DataBaseFichas
        ' Range(2, 26) yields C2 to C27. C3 and C7 are integer columns, read as flags, and the
        ' rest are text.
        Dim colunas = String.Join(",", Enumerable.Range(2, 26).Select(Function(i) $"C{i} " & If(i = 3 OrElse i = 7, "integer", "text")))
        ' Row 1 is fully filled with padded text, and row 2 has no Nome. Of row 1's links, only
        ' the non-empty LinkedFile entry, a.pdf, is expected to count.
        Executar($"create table UserData1 (ID integer, Nome text, {colunas});
            create table LinkItems (LinkedRecordID integer, LinkType text, Link text);
            insert into UserData1 (ID, Nome, C3, C7, C8, C9, C10, C17, C18, C19, C20, C21, C27)
                values (1, 'Alfa', 1, 0, ' nota ', 'x9', 'www', 'x17', 'a@b.pt', ' M ', ' S ', ' T ', 'Z');
            insert into UserData1 (ID, C8) values (2, ' sem nome ');
            insert into LinkItems values (1, 'LinkedFile', 'a.pdf'), (1, 'Outro', 'b.pdf'), (1, 'LinkedFile', ''),
                (1, 'LinkedFile', null), (2, 'LinkedFile', 'c.pdf')")
        ' The DAL opens the file read-only and exclusively, through its connection string.
        Return New DataBaseFichas With {.cnnStr = $"Data Source={Ficheiro};Open Mode=ExclusiveReadOnly"}
    End Function

    <Fact>
    Public Sub Lista_PorPosicao_SemNomeDeixadas_QuatroAparadas()
        ' Only the named row survives Lista. C3 = 1 reads as client and C7 = 0 as not supplier,
        ' and the four padded text columns come back trimmed, so " nota " becomes "nota".
        Dim f = Assert.Single(Fichas().Lista())
        Assert.Equal(1, f.ID)
        Assert.True(f.ECliente)
        Assert.False(f.EFornecedor)
        Assert.Equal({"nota", "M", "S", "T"}, {f.Notas, f.Mercado, f.Servicos, f.Tabelas})
        Assert.Equal({"www", "a@b.pt", "Z"}, {f.WEB, f.Email, f.ZonaOutros})
        ' Lista reads only the local file and calls no server procedure.
        Assert.Empty(Servidor.Chamadas)
    End Sub

    <Fact>
    Public Sub Lista_GuardadaSessentaMinutos()
        Dim dal = Fichas()
        Dim lista = dal.Lista()
        Executar("insert into UserData1 (ID, Nome) values (3, 'Beta')")
        ' Within the cache window, a second call returns the same list object, so the row inserted
        ' meanwhile stays unseen.
        Assert.Same(lista, dal.Lista())
        Assert.Single(lista)

        ' Moving the private DataUpdate timestamp back 61 minutes makes the cache stale, and the
        ' next Lista reloads and sees Beta.
        GetType(DataBaseFichas).GetField("DataUpdate", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(dal, Now.AddMinutes(-61))
        Assert.Equal({"Alfa", "Beta"}, dal.Lista().Select(Function(x) x.Nome))
    End Sub

    <Fact>
    Public Sub Ficha_PorID_ComFicheirosLigados()
        Dim dal = Fichas()
        Dim alfa = dal.Ficha(1)
        Assert.Equal("a@b.pt", alfa.Email)
        ' Ficha does not trim text, unlike Lista.
        Assert.Equal(" M ", alfa.Mercado)
        Assert.Equal({"a.pdf"}, alfa.Links)

        Dim semNome = dal.Ficha(2)
        ' Unlike Lista, Ficha returns a row even when it has no Nome.
        Assert.Null(semNome.Nome)
        Assert.Equal(" sem nome ", semNome.Notas)
        Assert.Equal({"c.pdf"}, semNome.Links)
        ' An unknown ID gives an empty object with ID 0, not Nothing.
        Assert.Equal(0, dal.Ficha(9).ID)
    End Sub
End Class
