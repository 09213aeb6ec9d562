Imports DAL

Public Class JQListaTests
    Inherits TesteServidor

    <Fact>
    Public Sub Lista_EnviaOsNoveArgumentos_TotalEmPaginas()
        Responder("Lista_Jq", Tabela("Total:Int32,Linha:Int64,Zona:String", {45, 1L, "Z1"}, {45, 2L, "Z2"}))
        Dim r = dalJQLista.GetInstance().Lista("Zonas", "Zona", 2, 20, "Zona", True, "Descricao", "Norte", "cn")
        ' All nine arguments go in by position, and page number and page size are expected as
        ' Short (2S, 20S).
        Assert.Equal(New Object() {"Zonas", "Zona", 2S, 20S, "Zona", True, "Descricao", "Norte", "cn"},
                     Chamada("Lista_Jq").Parametros.Select(Function(p) p.Valor))
        Assert.All(Chamada("Lista_Jq").Parametros, Sub(p) Assert.Equal("", p.Nome))
        Assert.Equal(2, r.page)
        Assert.Equal(45, r.records)
        ' 45 records at 20 rows per page gives 3 pages, because the partial last page of 5 rows
        ' also counts.
        Assert.Equal(3, r.total)
        Dim linhas = CType(r.rows, DataRowCollection)
        Assert.Equal(Of Object)("Z2", linhas(1)(0))
        ' The Total and Linha columns are expected to be removed, leaving only Zona in the rows
        ' handed back.
        Assert.Single(linhas(0).Table.Columns)
    End Sub

    <Fact>
    Public Sub Lista_SemLinhasDevolveNothing()
        Responder("Lista_Jq", Tabela("Total:Int32,Linha:Int64,Zona:String"))
        ' An empty result is expected to give Nothing rather than a page with zero records.
        Assert.Null(dalJQLista.GetInstance().Lista("Zonas", "Zona", 1, 20, Nothing, False, Nothing, Nothing, Nothing))
    End Sub
End Class
