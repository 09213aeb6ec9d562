Imports DAL
Imports Classes

''' <summary>Cash-on-delivery notes (COD) and signed delivery documents (DAC).</summary>
Public Class CodDacTests
    Inherits CartasPorteColunasBase

    ''' <summary>
    ''' A fixed date is used so that Data_Entrada can be compared exactly.
    ''' </summary>
    Private Shared ReadOnly Dia As Date = #2024-05-06#
    Private Shared ReadOnly G1 As Guid = Guid.NewGuid()

    ''' <summary>
    ''' Usernames "C1" and "c1" differ only in case and are expected in the same group. The third
    ''' row, with its own case, checks that grouping does not depend on case.
    ''' </summary>
    Private Shared Function Abertas() As DataTable
        Return Larga(ColunasCOD,
            {"Username", "C1", "Nome_Cliente", "Loja UM", "Carta_Porte", 5, "Valor", 12.5D, "Data_Entrada", Dia, "Caso", True,
             "Pedido_Documento_Observacoes", "obs", "FilialDestino", "LIS", "DAC", "D1"},
            {"Username", "c2", "Carta_Porte", 6}, {"Username", "c1", "Carta_Porte", 7})
    End Function

    ''' <summary>A note of no customer (NULL Username) before a customer's note.</summary>
    Private Shared Function SemCliente() As DataTable
        ' A row with NULL Username comes first, so the grouping must handle a Nothing key.
        Return Larga(ColunasCOD, {"Carta_Porte", 8}, {"Username", "c1", "Carta_Porte", 9})
    End Function

    ''' <summary>Customers with these notes; odd numbers are selected.</summary>
    Private Shared Function CODs(ParamArray grupos()() As Integer) As List(Of clsCliente_Carta_Porte_CODs)
        ' For example, CODs({5, 6}, {7}) builds two customers. Notes 5 and 7 are selected and have
        ' series "S5" and "S7".
        Return grupos.Select(Function(g) New clsCliente_Carta_Porte_CODs With {.Cartas_Porte = g.Select(Function(n) New clsCarta_Porte_CODs With {.Carta_Porte = n, .Serie = "S" & n, .Selecionada = n Mod 2 = 1}).ToList()}).ToList()
    End Function

    Private Shared Function DACs(ParamArray grupos()() As Integer) As List(Of clsCliente_Carta_Porte_DACs)
        Return grupos.Select(Function(g) New clsCliente_Carta_Porte_DACs With {.Cartas_Porte = g.Select(Function(n) New clsCarta_Porte_DACs With {.Carta_Porte = n, .Serie = "S" & n, .Selecionada = n Mod 2 = 1}).ToList()}).ToList()
    End Function

    <Fact>
    Public Sub AdicionarEAnular_COD_DAC_SoComSerieENumero()
        ' An empty or Nothing series, or a number of 0 or less, means no procedure is called at
        ' all.
        Cp().AdicionarCartaPorteCOD("", 5, 1D, "op")
        Cp().AnularCartaPorteCOD("A", 0, "op")
        Cp().AdicionarCartaPorteDAC(Nothing, 5, "op")
        Cp().AnularCartaPorteDAC("A", -1, "op")
        Assert.Empty(Procedimentos())
        Cp().AdicionarCartaPorteCOD("A", 5, 12.5D, "op")
        Recebeu("AdicionarCartaPorteCOD", "Serie", "A", "Carta_Porte", 5, "Valor", 12.5D, "Operador", "op")
        Cp().AnularCartaPorteCOD("A", 6, "op")
        Recebeu("AnularCartaPorteCOD", "Serie", "A", "Carta_Porte", 6, "Operador", "op")
        Cp().AdicionarCartaPorteDAC("B", 7, "op")
        Recebeu("AdicionarCartaPorteDAC", "Serie", "B", "Carta_Porte", 7, "Operador", "op")
        Cp().AnularCartaPorteDAC("B", 8, "op")
        Recebeu("AnularCartaPorteDAC", "Serie", "B", "Carta_Porte", 8, "Operador", "op")
    End Sub

    <Fact>
    Public Sub Ver_Cartas_Portes_CODs_Abertas_AgrupaPorClienteSemDistinguirMaiusculas()
        Responder("Ver_Cartas_Porte_CODs_Abertas", Abertas())
        ' An empty company is sent as NULL.
        Dim l = Cp().Ver_Cartas_Portes_CODs_Abertas("")
        Recebeu("Ver_Cartas_Porte_CODs_Abertas", "Empresa", Nothing)
        ' The group key is lower-cased. Rows "C1" and "c1" form one group reported as "c1", and
        ' the name "Loja UM" comes back as "loja um".
        Assert.Equal({"c1", "c2"}, l.Select(Function(c) c.Username))
        Assert.Equal("loja um", l(0).Nome)
        Assert.Equal({5, 7}, l(0).Cartas_Porte.Select(Function(c) c.Carta_Porte))
        Dim n = l(0).Cartas_Porte(0)
        Assert.Equal(12.5D, n.Valor)
        Assert.Equal(Dia, n.Data_Entrada)
        Assert.True(n.Caso)
        Assert.Equal("obs", n.Observacoes_Pagamento)
        Assert.Equal("LIS", n.FilialDestino)
        ' The export returns the procedure's table ungrouped, with all three rows.
        Assert.Equal(3, Cp().Ver_Cartas_Portes_CODs_Abertas_Exportar("E1").Rows.Count)
        Recebeu("Ver_Cartas_Porte_CODs_Abertas", "Empresa", "E1")
        Responder("Ver_Cartas_Porte_CODs_Abertas", SemCliente())
        ' The NULL-username note forms its own group with Username Nothing, ahead of c1.
        Assert.Equal({Nothing, "c1"}, Cp().Ver_Cartas_Portes_CODs_Abertas("").Select(Function(c) c.Username))
    End Sub

    <Fact>
    Public Sub Ver_Cartas_Portes_CODs_Falta_Assinatura_EExportar()
        Responder("Ver_Cartas_Porte_CODs_Falta_Assinatura", Abertas())
        Dim l = Cp().Ver_Cartas_Portes_CODs_Falta_Assinatura("E1")
        Recebeu("Ver_Cartas_Porte_CODs_Falta_Assinatura", "Empresa", "E1")
        ' Customer c1 holds notes 5 and 7, and c2 holds note 6.
        Assert.Equal({2, 1}, l.Select(Function(c) c.Cartas_Porte.Count))
        Assert.Equal(12.5D, l(0).Cartas_Porte(0).Valor)
        Assert.Equal(3, Cp().Ver_Cartas_Portes_CODs_Falta_Assinatura_Exportar(Nothing).Rows.Count)
        Recebeu("Ver_Cartas_Porte_CODs_Falta_Assinatura", "Empresa", Nothing)
        Responder("Ver_Cartas_Porte_CODs_Falta_Assinatura", SemCliente())
        Assert.Equal({Nothing, "c1"}, Cp().Ver_Cartas_Portes_CODs_Falta_Assinatura("").Select(Function(c) c.Username))
    End Sub

    <Fact>
    Public Sub Ver_Cartas_Portes_DACs_Abertas_Exportar_FaltaAssinatura()
        Responder("Ver_Cartas_Porte_DACs_Abertas", Abertas())
        Dim l = Cp().Ver_Cartas_Portes_DACs_Abertas("E1")
        Recebeu("Ver_Cartas_Porte_DACs_Abertas", "Empresa", "E1")
        Assert.Equal({"c1", "c2"}, l.Select(Function(c) c.Username))
        ' In the open list a NULL DAC reads as "".
        Assert.Equal({"D1", ""}, {l(0).Cartas_Porte(0).DAC, l(1).Cartas_Porte(0).DAC})
        Assert.Equal(Dia, l(0).Cartas_Porte(0).Data_Entrada)
        Assert.Equal(3, Cp().Ver_Cartas_Portes_DACs_Abertas_Exportar("").Rows.Count)
        Recebeu("Ver_Cartas_Porte_DACs_Abertas", "Empresa", Nothing)

        Responder("Ver_Cartas_Porte_DACs_Falta_Assinatura", Abertas())
        l = Cp().Ver_Cartas_Portes_DACs_Falta_Assinatura(Nothing)
        Recebeu("Ver_Cartas_Porte_DACs_Falta_Assinatura", "Empresa", Nothing)
        Assert.Equal({7}, l(0).Cartas_Porte.Skip(1).Select(Function(c) c.Carta_Porte))
        ' In the missing-signature list the same NULL DAC stays Nothing, and the payment remarks
        ' are still filled.
        Assert.Null(l(0).Cartas_Porte(0).DAC)
        Assert.Equal("obs", l(0).Cartas_Porte(0).Observacoes_Pagamento)
        Responder("Ver_Cartas_Porte_DACs_Abertas", SemCliente())
        Responder("Ver_Cartas_Porte_DACs_Falta_Assinatura", SemCliente())
        Assert.Equal({Nothing, "c1"}, Cp().Ver_Cartas_Portes_DACs_Abertas("").Select(Function(c) c.Username))
        Assert.Equal({Nothing, "c1"}, Cp().Ver_Cartas_Portes_DACs_Falta_Assinatura("").Select(Function(c) c.Username))
    End Sub

    <Fact>
    Public Sub getCartasPorteCOD_E_CartasDeUmEnvio()
        Responder("Ver_Cartas_Porte_COD", Tabela("Carta_Porte:Int32", {5}, {6}))
        Assert.Equal(2, Cp().getCartasPorteCOD().Rows.Count)
        ' Only the first row has G1, so each query by sending is expected to give just waybill 5.
        ' The DAC procedure gets a copy because a table can belong to only one DataSet.
        Dim envios = Tabela("ID_Envio:Guid,Carta_Porte:Int32", {G1, 5}, {Guid.NewGuid(), 6})
        Responder("Ver_Cartas_Porte_CODs_Registadas_Carta", envios)
        Responder("Ver_Cartas_Porte_DACs_Registadas_Carta", envios.Copy())
        Assert.Equal(Of Object)(5, Assert.Single(Cp().Ver_Cartas_Portes_CODs_Cartas(G1).Rows)("Carta_Porte"))
        Recebeu("Ver_Cartas_Porte_CODs_Registadas_Carta", "ID_Envio", G1)
        Assert.Single(Cp().Ver_Cartas_Portes_DACs_Cartas(G1).Rows)
        Recebeu("Ver_Cartas_Porte_DACs_Registadas_Carta", "ID_Envio", G1)
    End Sub

    <Fact>
    Public Sub Alterar_Carta_Porte_CODs_ValoresPorOmissaoVaoNULL()
        ' Apart from Valor, which is sent as 0, every parameter is expected as NULL here,
        ' Data_Entrega_Cliente included although it is set.
        Cp().Alterar_Carta_Porte_CODs(New clsCarta_Porte_CODs With {.Data_Entrega_Cliente = Dia})
        Recebeu("Alterar_Cartas_Porte_COD", "Carta_Porte", Nothing, "Serie", Nothing, "Data_Entrada", Nothing, "Meio_Pagamento_Entrada", Nothing, "Meio_Pagamento_Saida", Nothing,
                "Caso", Nothing, "Observacoes", Nothing, "Documento_Assinado", Nothing, "Data_Entrega_Cliente", Nothing, "Assinatura", Nothing, "Valor", 0D)
        ' With every field set, each value is passed through under its own parameter.
        Cp().Alterar_Carta_Porte_CODs(New clsCarta_Porte_CODs With {.Carta_Porte = 5, .Serie = "A", .Data_Entrada = Dia, .Meio_Pagamento_Entrada = "MB", .Meio_Pagamento_Saida = "TR",
                                      .Caso = True, .Observacoes = "o", .Documento_Assinado = True, .Data_Entrega_Cliente = Dia.AddDays(1), .Assinatura = "Rui", .Valor = 9.5D})
        Recebeu("Alterar_Cartas_Porte_COD", "Carta_Porte", 5, "Serie", "A", "Data_Entrada", Dia, "Meio_Pagamento_Entrada", "MB", "Meio_Pagamento_Saida", "TR",
                "Caso", True, "Observacoes", "o", "Documento_Assinado", True, "Data_Entrega_Cliente", Dia.AddDays(1), "Assinatura", "Rui", "Valor", 9.5D)
    End Sub

    <Fact>
    Public Sub Alterar_Carta_Porte_DACs_ValoresPorOmissaoVaoNULL()
        ' With default fields, every DAC parameter is expected as NULL, including the delivery
        ' date that was set.
        Cp().Alterar_Carta_Porte_DACs(New clsCarta_Porte_DACs With {.Data_Entrega_Cliente = Dia})
        Recebeu("Alterar_Cartas_Porte_DAC", "Carta_Porte", Nothing, "Serie", Nothing, "Data_Entrada", Nothing, "Caso", Nothing, "Observacoes", Nothing,
                "Documento_Assinado", Nothing, "Data_Entrega_Cliente", Nothing, "Assinatura", Nothing)
        Cp().Alterar_Carta_Porte_DACs(New clsCarta_Porte_DACs With {.Carta_Porte = 5, .Serie = "A", .Data_Entrada = Dia, .Caso = True, .Observacoes = "o",
                                      .Documento_Assinado = True, .Data_Entrega_Cliente = Dia.AddDays(1), .Assinatura = "Rui"})
        Recebeu("Alterar_Cartas_Porte_DAC", "Carta_Porte", 5, "Serie", "A", "Data_Entrada", Dia, "Caso", True, "Observacoes", "o",
                "Documento_Assinado", True, "Data_Entrega_Cliente", Dia.AddDays(1), "Assinatura", "Rui")
    End Sub

    <Fact>
    Public Sub Registar_Envio_CODs_SoAsSelecionadasComUmIDDeLote()
        ' Only the selected notes 5 and 7 are sent, each in its own call, and all of them share
        ' one new ID_Envio.
        Dim id = Cp().Registar_Envio_Cartas_Portes_CODs(CODs({5, 6}, {7}))
        Assert.NotEqual(Guid.Empty, id)
        Assert.Equal({5, 7}, Servidor.Chamadas.Select(Function(c) CInt(c.Valor("Carta_Porte"))))
        Assert.All(Servidor.Chamadas, Sub(c) Assert.Equal(Of Object)(id, c.Valor("ID_Envio")))
        Recebeu("Registo_Envio_Cartas_Portes_CODs", "Serie", "S7")
        ' A Nothing list gives Guid.Empty and adds no calls, so the count stays at 2.
        Assert.Equal(Guid.Empty, Cp().Registar_Envio_Cartas_Portes_CODs(Nothing))
        Assert.Equal(2, Procedimentos().Length)
    End Sub

    <Fact>
    Public Sub Registar_Envio_DACs_SoAsSelecionadasComUmIDDeLote()
        ' Notes 1 and 3 are selected. The second batch has only the even note 4, so it sends
        ' nothing, and its return value differs from the first id.
        Dim id = Cp().Registar_Envio_Cartas_Portes_DACs(DACs({1, 2}, {4}, {3}))
        Assert.NotEqual(Cp().Registar_Envio_Cartas_Portes_DACs(DACs({4})), id)
        Assert.Equal({"S1", "S3"}, Servidor.Chamadas.Select(Function(c) CStr(c.Valor("Serie"))))
        Assert.All(Servidor.Chamadas, Sub(c) Assert.Equal(Of Object)(id, c.Valor("ID_Envio")))
        Recebeu("Registo_Envio_Cartas_Portes_DACs", "Carta_Porte", 3)
        Assert.Equal(Guid.Empty, Cp().Registar_Envio_Cartas_Portes_DACs(Nothing))
    End Sub

    <Fact>
    Public Sub RegistarEmailCartasPortesCODs_SoAsSelecionadas_ENenhumaNaoChama()
        ' When no note is selected, the procedure is not called.
        Cp().RegistarEmailCartasPortesCODs(CODs({6}, {}))
        Assert.Empty(Procedimentos())
        Cp().RegistarEmailCartasPortesCODs(CODs({5, 6}, {7}))
        ' The selected notes are sent together as XML in one CartasPorte parameter. Note 6, which
        ' is not selected, is left out.
        Dim xml = CStr(Chamada("RegistarEmailCartasPortesCODs").Valor("CartasPorte"))
        Assert.Contains("<Carta_Porte>5</Carta_Porte>", xml)
        Assert.Contains("<Carta_Porte>7</Carta_Porte>", xml)
        Assert.DoesNotContain("<Carta_Porte>6</Carta_Porte>", xml)
    End Sub
End Class
