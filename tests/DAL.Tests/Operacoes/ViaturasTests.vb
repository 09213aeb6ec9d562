Imports Classes
Imports DAL

Public Class ViaturasTests
    Inherits TesteServidor

    ''' <summary>
    ''' Every field is filled, so RegistarAbastecimento can be checked field by field. The optional
    ''' date lets batch tests tell records apart, or pass a value that fails.
    ''' </summary>
    Private Shared Function Abastecimento(Optional data As Date = #2026-02-03 08:00:00#) As Abastecimento
        Return New Abastecimento With {.Viatura = "AA-00-BB", .Operador = "rui", .Data = data, .KMs = 120500,
            .Valor = 61.5D, .Litros = 40.25D, .ValorAdBlue = 0D, .LitrosAdBlue = 0D, .Posto = "P1"}
    End Function

    <Fact>
    Public Sub Gravar_Eliminar_Lista_Ficha()
        ' Gravar serializes the whole Viatura to XML in the "umaViatura" parameter. Only the
        ' Matricula element is checked.
        Viaturas.GetInstance().Gravar(New Viatura With {.Matricula = "AA-00-BB"})
        Assert.Contains("<Matricula>AA-00-BB</Matricula>", CStr(Chamada("GravarViatura").Valor("umaViatura")))
        Viaturas.GetInstance().Eliminar("AA-00-BB")
        Recebeu("EliminarViatura", "Matricula", "AA-00-BB")

        Responder("getViaturasFilial", Tabela("Matricula:String", {"AA-00-BB"}, {"CC-11-DD"}))
        ' Lista with an empty filial reads getViaturasFilial and sends Filial as Nothing. The
        ' plates come back in reply order.
        Assert.Equal({"AA-00-BB", "CC-11-DD"}, Viaturas.GetInstance().Lista("").Select(Function(v) v.Matricula))
        Recebeu("getViaturasFilial", "Filial", Nothing)
        ' Lista with no argument uses a different procedure, getViaturas, and asks only for
        ' operational vehicles by sending SoOperacionais True.
        Responder("getViaturas", Tabela("Matricula:String", {"AA-00-BB"}))
        Assert.Equal("AA-00-BB", Assert.Single(Viaturas.GetInstance().Lista()).Matricula)
        Recebeu("getViaturas", "SoOperacionais", True)

        Responder("getViatura", Tabela("Matricula:String,Operacional:Boolean", {"AA-00-BB", True}))
        ' A lowercase key is expected to find the row stored in uppercase. With the same reply
        ' registered, a plate not in it is expected to give Nothing rather than an error.
        Assert.True(Viaturas.GetInstance().Ficha("aa-00-bb").Operacional)
        Assert.Null(Viaturas.GetInstance().Ficha("ZZ-99-ZZ"))
    End Sub

    <Fact>
    Public Sub RegistarAbastecimento_EnviaCadaCampo()
        ' Each Abastecimento field is sent as its own parameter under the same name. That includes
        ' the zero AdBlue values, which are sent rather than dropped.
        Viaturas.GetInstance().RegistarAbastecimento(Abastecimento())
        Recebeu("RegistarAbastecimento", "Viatura", "AA-00-BB", "Operador", "rui", "Data", #2026-02-03 08:00:00#, "KMs", 120500,
                "Valor", 61.5D, "Litros", 40.25D, "ValorAdBlue", 0D, "LitrosAdBlue", 0D, "Posto", "P1")
    End Sub

    <Fact>
    Public Sub RegistarAbastecimentos_UmaTransacao_ParaNoPrimeiroErro()
        ' An empty list must not reach the server at all.
        Viaturas.GetInstance().RegistarAbastecimentos(New List(Of Abastecimento))
        Assert.Empty(Procedimentos())

        ' Two records give two calls. The last call must carry the second record's date, which
        ' shows they are sent in list order.
        Viaturas.GetInstance().RegistarAbastecimentos({Abastecimento(), Abastecimento(#2026-02-04#)}.ToList())
        Assert.Equal(2, Procedimentos().Length)
        Recebeu("RegistarAbastecimento", "Data", #2026-02-04#, "Litros", 40.25D)

        ' Clears the recorded calls so that the count after the failure covers only this batch.
        Servidor.Limpar()
        ' A date SQL datetime cannot hold fails the second record; the third is never sent.
        Assert.ThrowsAny(Of Exception)(Sub() Viaturas.GetInstance().RegistarAbastecimentos({Abastecimento(), Abastecimento(Date.MinValue), Abastecimento()}.ToList()))
        ' Exactly one call shows that records are sent one at a time as the list is walked. They
        ' are not all validated before the first one goes out.
        Assert.Single(Procedimentos())
    End Sub

    <Fact>
    Public Sub RegistarUsoViaturas_CadaRegisto()
        Dim uso As New RegistoUsoViatura With {.Viatura = "AA-00-BB", .Operador = "rui", .Data = #2026-02-03#, .KMs = 10, .Inicio = True}
        ' The second record leaves Operador, KMs and Inicio unset. Its expected Inicio is False,
        ' the Boolean default, not Nothing.
        Viaturas.GetInstance().RegistarUsoViaturas({uso, New RegistoUsoViatura With {.Viatura = "CC-11-DD", .Data = #2026-02-03#}}.ToList())
        Assert.Equal(2, Procedimentos().Length)
        ' Chamadas(0) is the first record's call. Its Inicio and KMs must keep their original
        ' types, Boolean and Integer.
        Dim primeira = Servidor.Chamadas(0)
        Assert.Equal(Of Object)(True, primeira.Valor("Inicio"))
        Assert.Equal(Of Object)(10, primeira.Valor("KMs"))
        Recebeu("RegistarUsoViaturas", "Viatura", "CC-11-DD", "Inicio", False)
    End Sub

    <Fact>
    Public Sub ListasDeAbastecimentos_Postos()
        ' One row serves both fuel lists. The Estafeta column is present because
        ' ListaAbastecimentosViaturasEstafeta reads the same shape. The second reply gets its own
        ' copy of the table.
        Dim linhas = Tabela("Viatura:String,Estafeta:String,Data:DateTime,KMs:Int32,Valor:Decimal,Litros:Decimal",
                            {"AA-00-BB", "rui", #2026-02-03#, 120500, 61.5D, 40.25D})
        Responder("getViaturaAbastecimentos", linhas)
        Dim a = Assert.Single(Viaturas.GetInstance().ListaAbastecimentosViatura("AA-00-BB", #2026-02-01#, #2026-02-28#))
        Assert.Equal(120500, a.KMs)
        Assert.Equal(61.5D, a.Valor)
        ' The vehicle and both ends of the date range are sent under DataInicial and DataFinal.
        Recebeu("getViaturaAbastecimentos", "Viatura", "AA-00-BB", "DataInicial", #2026-02-01#, "DataFinal", #2026-02-28#)

        Responder("getViaturasAbastecimentosEstafeta", linhas.Copy())
        Assert.Equal(40.25D, Assert.Single(Viaturas.GetInstance().ListaAbastecimentosViaturasEstafeta("rui", #2026-02-01#, #2026-02-28#)).Litros)
        ' Only the Estafeta and DataInicial parameters are listed in this check.
        Recebeu("getViaturasAbastecimentosEstafeta", "Estafeta", "rui", "DataInicial", #2026-02-01#)

        Responder("getPostosAbastecimento", Tabela("Posto:String,Descricao:String", {"P1", "Galp"}, {"P2", "BP"}))
        ' Postos come back in reply order, and only their codes are compared.
        Assert.Equal({"P1", "P2"}, Viaturas.GetInstance().ListaPostosAbastecimento().Select(Function(p) p.Posto))
    End Sub

    <Fact>
    Public Sub ListasDeUso_TiposManutencao()
        ' The usage rows carry KMs and a Boolean Inicio, which must be read back with their types
        ' intact.
        Dim linhas = Tabela("Viatura:String,Estafeta:String,Data:DateTime,KMs:Int32,Inicio:Boolean", {"AA-00-BB", "rui", #2026-02-03#, 99, True})
        Responder("getViaturaRegistosUso", linhas)
        Dim u = Assert.Single(Viaturas.GetInstance().ListaRegistarUsoViatura("AA-00-BB", #2026-02-01#, #2026-02-28#))
        Assert.Equal(99, u.KMs)
        Assert.True(u.Inicio)
        ' Only the vehicle and the end date of the range are listed in this check.
        Recebeu("getViaturaRegistosUso", "Viatura", "AA-00-BB", "DataFinal", #2026-02-28#)

        Responder("getUsoViaturasEstafeta", linhas.Copy())
        Assert.Equal(#2026-02-03#, Assert.Single(Viaturas.GetInstance().ListaUsoViaturasEstafeta("rui", #2026-02-01#, #2026-02-28#)).Data)
        Recebeu("getUsoViaturasEstafeta", "Estafeta", "rui", "DataInicial", #2026-02-01#)

        Responder("getTiposManutencaoViaturas", Tabela("Tipo:String", {"Pneus"}, {"Óleo"}))
        ' getTiposManutencao returns plain strings taken from the Tipo column, in row order,
        ' including accented text.
        Assert.Equal({"Pneus", "Óleo"}, Viaturas.GetInstance().getTiposManutencao())
    End Sub
End Class
