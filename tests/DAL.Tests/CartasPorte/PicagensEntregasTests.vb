Imports DAL
Imports Classes

''' <summary>Scans, collected notes, volume audits and couriers' deliveries.</summary>
Public Class PicagensEntregasTests
    Inherits CartasPorteColunasBase

    Private Shared ReadOnly G1 As Guid = Guid.NewGuid(), G2 As Guid = Guid.NewGuid()

    <Fact>
    Public Sub RegistarPicagem_CortaA70_ESemCodigoNaoChama()
        ' An empty code and Nothing are both skipped before any call.
        Cp().RegistarPicagem("", "op")
        Cp().RegistarPicagem(Nothing, "op")
        Assert.Empty(Procedimentos())
        Cp().RegistarPicagem(New String("7"c, 75), "op")
        ' A 75-character code is expected to be cut to its first 70 characters.
        Recebeu("RegistarPicagem", "Barcode", New String("7"c, 70), "Operador", "op")
    End Sub

    <Fact>
    Public Sub getCartasPorteRecolhidas_JuntaPacotesPorIDEErrosPorNumeroESerie()
        ' The response has four tables: collected notes, packages by note ID, invalid barcodes,
        ' and errors keyed by number and series.
        Responder("getCartasPorteRecolhidas",
                  Tabela("ID:Guid,Carta_Porte:Int32,Serie:String", {G1, 5, "A"}, {G2, 6, "A"}),
                  Tabela("ID:Guid,BarCode:String", {G1, "B1"}, {G1, "B2"}),
                  Tabela("BarCode:String,Erro:String", {"X", "?"}),
                  Tabela("Carta_Porte:Int32,Serie:String,Erro:String", {5, "A", "Peso"}, {6, "B", "?"}))
        Dim r = Cp().getCartasPorteRecolhidas(#2024-05-06#)
        Recebeu("getCartasPorteRecolhidas", "Dia", #2024-05-06#)
        Assert.Equal(6, r.CartasPorte(1).Carta_Porte)
        ' G1 gets both of its packages, and G2 gets none.
        Assert.Equal({"B1", "B2"}, r.CartasPorte(0).Pacotes.Select(Function(p) p.BarCode))
        Assert.Empty(r.CartasPorte(1).Pacotes)
        Assert.Equal("X", Assert.Single(r.Invalidas).BarCode)
        Assert.Equal(2, r.Erros.Count)
        ' Only the 5/A error attaches, because the 6/B error differs in series from note 6/A; both
        ' errors still stay in Erros.
        Assert.Equal("Peso", Assert.Single(r.CartasPorte(0).Erros).Erro)
        Assert.Empty(r.CartasPorte(1).Erros)
    End Sub

    <Fact>
    Public Sub Lista_PorCodigosDeBarras_ComOsVolumesDeCadaNota()
        ' Volumes join on ID_CP, so i1 gets two volumes and the i9 row belongs to no note.
        Responder("verCartasPorteBarCode",
                  Tabela("ID:String,Carta_Porte:Int32,Serie:String", {"i1", 5, "A"}, {"i2", 6, "A"}),
                  Tabela("ID_CP:String,Id_Pacote:Int16,BarCode:String", {"i1", 1S, "B1"}, {"i1", 2S, "B2"}, {"i9", 1S, "B9"}))
        Dim l = Cp().Lista(New List(Of String) From {"B1", "B2"})
        Assert.Contains("<string>B2</string>", CStr(Chamada("verCartasPorteBarCode").Valor("BarCodes")))
        Assert.Equal(5, l(0).Carta_Porte)
        Assert.Equal({CShort(1), CShort(2)}, l(0).ListaVolumes.Select(Function(v) v.Id_Pacote))
        Assert.Empty(l(1).ListaVolumes)
    End Sub

    <Fact>
    Public Sub AuditarVolume_EAuditarVolumes()
        Dim a As New AuditoriaVolume With {.Operador = "op", .Barcode = "B1", .Peso = 1.5D, .Comprimento = 10D, .Largura = 20D, .Altura = 30D}
        Cp().AuditarVolume(a)
        ' The single audit sends each field as its own parameter.
        Recebeu("registarAuditoriaVolume", "Operador", "op", "Barcode", "B1", "Peso", 1.5D, "Comprimento", 10D, "Largura", 20D, "Altura", 30D)
        Cp().AuditarVolumes(New List(Of AuditoriaVolume) From {a, New AuditoriaVolume With {.Barcode = "B2"}})
        ' The batch goes as one XML parameter, with 1.5 written with a point and the second volume
        ' carrying only its barcode.
        Dim xml = CStr(Chamada("registarAuditoriaVolumes").Valor("Volumes"))
        Assert.Contains("<Peso>1.5</Peso>", xml)
        Assert.Contains("<Barcode>B2</Barcode>", xml)
    End Sub

    <Fact>
    Public Sub RegistarEntregas_UmaChamadaComOLote()
        Cp().RegistarEntregas(New List(Of RegistoEntrega) From {New RegistoEntrega(), New RegistoEntrega With {.Carta_Porte = 5, .Serie = "A"}})
        Dim xml = CStr(Recebeu("RegistarEntregas").Valor("Entregas"))
        ' Splitting on the opening tag and subtracting one counts the records, so two means both
        ' entries, the default one included, went in the one call.
        Assert.Equal(2, xml.Split("<RegistoEntrega>").Length - 1)
        Assert.Contains("<Carta_Porte>5</Carta_Porte>", xml)
    End Sub

    <Fact>
    Public Sub EntregasDoEstafeta_TabelasELista()
        Dim dia = #2024-05-06#
        Responder("getEstafetaEntregasTodasDia", Tabela("Estafeta:String,AWB:String,Carta_Porte:Int32", {"E1", "A5", 5}, {"E1", "A6", 6}, {"E2", "A7", 7}))
        ' Without a date the same procedure is used with only Estafeta, and the two E1 rows are
        ' expected back.
        Assert.Equal(2, Cp().getEstafetaEntregas("E1").Rows.Count)
        Recebeu("getEstafetaEntregasTodasDia", "Estafeta", "E1")
        Assert.Equal(Of Object)("A7", Cp().getEstafetaEntregasTodasDia("E2", dia).Rows(0)("AWB"))
        Recebeu("getEstafetaEntregasTodasDia", "Estafeta", "E2", "Data", dia)
        ' The typed list uses the same procedure with a date and keeps the E1 rows, waybills 5 and
        ' 6.
        Assert.Equal({5, 6}, Cp().ListaEntregasEstafeta("E1", dia).Select(Function(e) e.Carta_Porte))
        Recebeu("getEstafetaEntregasTodasDia", "Estafeta", "E1", "Data", dia)
    End Sub

    <Fact>
    Public Sub ListaEntregasCOD_CODTodos_HistoricoSeguros()
        Dim dia = #2024-05-06#
        Responder("getEstafetaEntregasCOD", Tabela("Valor:Decimal", {10D}, {20D}))
        Assert.Equal({10D, 20D}, Cp().ListaEntregasCOD("E1", dia).Select(Function(c) c.Valor))
        Recebeu("getEstafetaEntregasCOD", "Estafeta", "E1", "Data", dia)
        Responder("getEstafetaEntregasCODTodos", Tabela("Valor:Decimal", {30D}))
        Assert.Equal(30D, Assert.Single(Cp().ListaEntregasCODTodos(dia)).Valor)
        Recebeu("getEstafetaEntregasCODTodos", "Data", dia)
        Responder("getHistoricoSeguros", Tabela("ValorSeguro:Decimal", {1D}, {2D}, {3D}))
        ' The insurance history takes a cargo type and a date range, here thirty days from dia.
        Assert.Equal(3D, Cp().ListaHistoricoSeguros("T1", dia, dia.AddDays(30))(2).ValorSeguro)
        Recebeu("getHistoricoSeguros", "TipologiaCarga", "T1", "DataInicio", dia, "DataFim", dia.AddDays(30))
    End Sub
End Class
