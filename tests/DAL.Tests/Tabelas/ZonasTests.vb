Imports DAL
Imports Classes

Public Class ZonasTests
    Inherits TesteServidor

    <Fact>
    Public Sub Zonas_EscritaListaFichaPesquisa()
        Dim dal = dalZonas.GetInstance()
        dal.Inserir(New clsZonas With {.Zona = "Z1", .Descricao = ""})
        Recebeu("Inserir_Zona", "Zona", "Z1", "Descricao", Nothing)
        ' Zona is unset, so it is expected as NULL. The empty Zona on the delete below stays the
        ' empty string.
        dal.Alterar(New clsZonas With {.Descricao = "Norte"})
        Recebeu("Alterar_Zona", "Zona", Nothing, "Descricao", "Norte")
        dal.Eliminar("")
        Recebeu("Eliminar_Zona", "Zona", "")

        Dim zonas = Tabela("Zona:String,Descricao:String", {"Z1", "Norte"}, {"Z2", Nothing})
        Responder("ver_Zonas", zonas)
        Assert.Equal({"Norte", Nothing}, dal.Lista().Select(Function(z) z.Descricao))
        ' A copy is needed because zonas already belongs to the DataSet for ver_Zonas.
        Responder("ver_Zona", zonas.Copy())
        Assert.Equal("Norte", dal.Ficha("Z1").Descricao)
        ' Pesquisa is expected to map the Zona key to Codigo and Descricao to Nome. It gives
        ' Nothing for a key absent from the answer.
        Dim simples = dal.Pesquisa("Z1")
        Assert.Equal("Z1", simples.Codigo)
        Assert.Equal("Norte", simples.Nome)
        Assert.Null(dal.Pesquisa("Z3"))
    End Sub

    <Fact>
    Public Sub Zonas_TiposZona()
        Responder("getTiposZona", Tabela("Tipo:String,Descricao:String", {"N", "Nacional"}, {"I", Nothing}))
        Dim tipos = dalZonas.GetInstance().getTiposZona()
        ' Types come back in the answer's row order.
        Assert.Equal({"N", "I"}, tipos.Select(Function(t) t.Tipo))
        Assert.Equal("Nacional", tipos(0).Descricao)
    End Sub

    <Fact>
    Public Sub ZonasPaises_EscritaListaFicha()
        Dim dal = dalZonas_Paises.GetInstance()
        dal.Inserir(New clsZonas_Paises With {.Servico = "24H", .Zona = "Z1", .Pais = "ES", .Cliente = ""})
        Recebeu("Inserir_Zona_Pais", "Servico", "24H", "Zona", "Z1", "Pais", "ES", "Cliente", Nothing)
        ' Zona is unset and expected as NULL; only Zona and Cliente are checked.
        dal.Alterar(New clsZonas_Paises With {.Servico = "24H", .Pais = "ES", .Cliente = "C1"})
        Recebeu("Alterar_Zona_Pais", "Zona", Nothing, "Cliente", "C1")
        ' Here an empty Cliente on delete is expected as NULL, unlike the empty key of
        ' Eliminar_Zona.
        dal.Eliminar("24H", "ES", "")
        Recebeu("Eliminar_Zona_Pais", "Servico", "24H", "Pais", "ES", "Cliente", Nothing)

        Dim linhas = Tabela("Servico:String,Zona:String,Pais:String,Cliente:String", {"24H", "Z1", "ES", "C1"}, {"24H", "Z2", "FR", Nothing})
        Responder("ver_Zonas_Paises", linhas)
        Assert.Equal({"C1", Nothing}, dal.Lista().Select(Function(z) z.Cliente))
        Responder("ver_Zona_Pais", linhas.Copy())
        ' All three key parts must match. C2 has no row, while the empty Cliente finds the FR row
        ' whose Cliente is DBNull.
        Assert.Equal("Z1", dal.Ficha("24H", "ES", "C1").Zona)
        Assert.Null(dal.Ficha("24H", "ES", "C2"))
        Assert.Equal("Z2", dal.Ficha("24H", "FR", "").Zona)
    End Sub

    ''' <summary>
    ''' The two rows share service, zone, empty client and packet, and differ only in Peso; the
    ''' second has no Preco_R.
    ''' </summary>
    Private Shared Function Precos() As DataTable
        Return Tabela("Servico:String,Zona:String,Cliente:String,Pacote:String,Peso:Decimal,Preco_E:Decimal,Preco_R:Decimal",
                      {"24H", "Z1", Nothing, "CX", 5D, 7.5D, 8.25D}, {"24H", "Z1", Nothing, "CX", 10D, 9D, Nothing})
    End Function

    <Fact>
    Public Sub ZonasPrecos_EscritaListaFicha()
        Dim dal = dalZonas_Precos.GetInstance()
        ' One object is reused, so the update differs from the insert only in Preco_R.
        Dim preco As New Classes.clsZonas_Precos With {.Servico = "24H", .Zona = "Z1", .Cliente = "", .Pacote = "CX", .Peso = 5D, .Preco_E = 7.5D, .Preco_R = 8.25D}
        dal.Inserir(preco)
        Recebeu("Inserir_Zona_Preco", "Servico", "24H", "Cliente", Nothing, "Peso", 5D, "Preco_E", 7.5D, "Preco_R", 8.25D)
        ' Zero counts as a price: the update is expected to send 0D, not NULL.
        preco.Preco_R = 0D
        dal.Alterar(preco)
        Recebeu("Alterar_Zona_Preco", "Zona", "Z1", "Pacote", "CX", "Preco_R", 0D)
        dal.Eliminar("24H", "Z1", "", "CX", 10D)
        Recebeu("Eliminar_Zona_Preco", "Cliente", Nothing, "Pacote", "CX", "Peso", 10D)

        Responder("ver_Zonas_Precos", Precos())
        Dim lista = dal.Lista()
        Assert.Equal({7.5D, 9D}, lista.Select(Function(p) p.Preco_E))
        ' The second row's DBNull Preco_R is expected to read as 0D.
        Assert.Equal(0D, lista(1).Preco_R)
        ' The empty client matches the rows' DBNull Cliente, and Peso 10D picks the second row.
        ' The call goes to ver_Zonas_Precos, the same procedure Lista uses.
        Dim ficha = dal.Ficha("24H", "Z1", "", "CX", 10D)
        Assert.Equal(9D, ficha.Preco_E)
        Recebeu("ver_Zonas_Precos", "Cliente", Nothing, "Peso", 10D)
    End Sub

    <Fact>
    Public Sub ZonaPrecoKG_EscritaListaFicha()
        Dim dal = dalZona_Preco_KG.GetInstance()
        Dim preco As New clsZona_Preco_KG With {.Servico = "24H", .Zona = "Z1", .Cliente = "", .Pacote = "CX", .Preco_E = 0.75D, .Preco_R = 0.8D}
        dal.Inserir(preco)
        Recebeu("Inserir_Zona_Preco_KG", "Servico", "24H", "Cliente", Nothing, "Preco_E", 0.75D, "Preco_R", 0.8D)
        ' Emptying Zona makes the update send it as NULL.
        preco.Zona = ""
        dal.Alterar(preco)
        Recebeu("Alterar_Zona_Preco_KG", "Zona", Nothing, "Pacote", "CX", "Preco_E", 0.75D)
        dal.Eliminar("24H", "Z1", "", "")
        ' The empty Cliente and Pacote are both expected as NULL on delete.
        Recebeu("Eliminar_Zona_Preco_KG", "Zona", "Z1", "Cliente", Nothing, "Pacote", Nothing)

        Dim linhas = Tabela("Servico:String,Zona:String,Cliente:String,Pacote:String,Preco_E:Decimal,Preco_R:Decimal",
                            {"24H", "Z1", "C1", "CX", 0.75D, Nothing}, {"24H", "Z2", "C1", "CX", 1.1D, 1.2D})
        Responder("ver_Zona_Preco_KG", linhas)
        ' The first row's DBNull Preco_R reads as 0D.
        Assert.Equal({0D, 1.2D}, dal.Lista().Select(Function(p) p.Preco_R))
        Assert.Equal(1.1D, dal.Ficha("24H", "Z2", "C1", "CX").Preco_E)
        Recebeu("ver_Zona_Preco_KG", "Zona", "Z2", "Cliente", "C1")
        ' This is a new one-row answer for the same procedure, which the next Ficha is expected to
        ' read; its Cliente is DBNull.
        Responder("ver_Zona_Preco_KG", Tabela("Servico:String,Zona:String,Cliente:String,Pacote:String,Preco_E:Decimal,Preco_R:Decimal", {"24H", "Z3", Nothing, "CX", 2D, 2D}))
        ' The empty client argument matches that DBNull Cliente.
        Assert.Equal(2D, dal.Ficha("24H", "Z3", "", "CX").Preco_E)
    End Sub

    <Fact>
    Public Sub ZonaClientes_EscritaListaFicha()
        Dim dal = dalZona_Clientes.GetInstance()
        dal.Inserir(New clsZona_Clientes With {.Zona = "Z1", .Cliente = ""})
        Recebeu("Inserir_Zona_Cliente", "Zona", "Z1", "Cliente", Nothing)
        dal.Alterar(New clsZona_Clientes With {.Cliente = "C1"})
        Recebeu("Alterar_Zona_Cliente", "Zona", Nothing, "Cliente", "C1")
        ' This delete takes no arguments, and the procedure must receive no parameters at all.
        dal.Eliminar()
        Assert.Empty(Chamada("Eliminar_Zona_Cliente").Parametros)

        For Each p In {"ver_Zona_Clientes", "ver_Zona_Cliente"}
            Responder(p, Tabela("Zona:String,Cliente:String", {"Z1", "C1"}, {"Z2", Nothing}))
        Next
        Assert.Equal({"C1", Nothing}, dal.Lista().Select(Function(z) z.Cliente))
        ' Ficha takes no key and is expected to give the first row of the answer.
        Assert.Equal("Z1", dal.Ficha().Zona)
    End Sub
End Class
