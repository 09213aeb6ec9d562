Imports Classes
Imports DAL

''' <summary>
''' Checks that dalConfiguracao stores every setting as a Propriedade/Valor pair and reads such
''' pairs back into clsParametros.
''' </summary>
Public Class ConfiguracaoTests
    Inherits TesteServidor

    ''' <summary>Every setting that Inserir writes, each with a value of its own.</summary>
    Private Shared Function Parametros() As clsParametros
        ' The lists have different lengths, so a join or split mistake would show.
        Dim p As New clsParametros With {.SMTP_SSL = True, .SMTP_Port = 587, .Caixa_Irregular_Valor = 1.5D, .Contra_Reembolso_Internacional = 2.25D,
            .Contra_Reembolso_Nacional = 3D, .Seguro_Internacional_Percentagem = 0.5D, .Seguro_Internacional_Valor_Minimo = 10D,
            .Seguro_Nacional_Percentagem = 0.25D, .Seguro_Nacional_Valor_Minimo = 7.5D,
            .UPS_Contas = New List(Of String) From {"U1", "U2"}, .Envialia_Contas = New List(Of String) From {"E1", "E2", "E3"},
            .Chronopost_Contas = New List(Of String) From {"C1"}, .Ochoa_Contas = New List(Of String) From {"O1", "O2"},
            .Transporta_Contas = New List(Of String) From {"T1"}, .Redur_Contas = New List(Of String) From {"R1", "R2"},
            .GLS_Contas = New List(Of String) From {"G1", "G2"}}
        ' Each String setting gets "v-" plus its own name, so every stored value identifies its
        ' property.
        For Each prop In GetType(clsParametros).GetProperties().Where(Function(x) x.PropertyType Is GetType(String))
            prop.SetValue(p, "v-" & prop.Name)
        Next
        Return p
    End Function

    <Fact>
    Public Sub InserirParametros_ApagaTudoEGravaCadaChave()
        dalConfiguracao.GetInstance().Inserir(Parametros())
        Dim procs = Procedimentos()
        ' Inserir deletes all settings first, then inserts 63 keys, one call each.
        Assert.Equal("Eliminar_Configuracoes", procs(0))
        Assert.Equal(63, procs.Skip(1).Count(Function(x) x = "Inserir_Configuracao"))
        ' ToDictionary throws on a repeated key, so this also proves that each key is written only
        ' once.
        Dim valores = Servidor.Chamadas.Skip(1).ToDictionary(Function(c) CStr(c.Valor("Propriedade")), Function(c) CStr(c.Valor("Valor")))
        ' Booleans are stored as "1", and numbers are stored through ToString.
        Assert.Equal("1", valores("SMTP_SSL"))
        Assert.Equal("587", valores("SMTP_Port"))
        ' The SMTP and Ochoa passwords are stored encrypted with the one-argument Encriptar, while
        ' the UPS password is stored as is.
        Assert.NotEqual("v-SMTP_Password", valores("SMTP_Password"))
        Assert.Equal("v-SMTP_Password", Seguranca.Desencriptar(CStr(valores("SMTP_Password"))))
        Assert.Equal("v-Ochoa_Password", Seguranca.Desencriptar(CStr(valores("Ochoa_Password"))))
        Assert.Equal("v-UPS_Password", valores("UPS_Password"))
        ' Lists are joined with ";".
        Assert.Equal("U1;U2", valores("UPS_Contas"))
        Assert.Equal("E1;E2;E3", valores("Envialia_Contas"))
        ' Ochoa_Contas is stored under the key Ochoa_Conta, so the String property Ochoa_Conta is
        ' stored as Ochoa_Conta_.
        Assert.Equal("O1;O2", valores("Ochoa_Conta"))
        Assert.Equal("v-Ochoa_Conta", valores("Ochoa_Conta_"))
        ' Decimals use the current culture's ToString, and the reader must parse them back the
        ' same way.
        Assert.Equal(1.5D.ToString(), valores("Caixa_Irregular_Valor"))
    End Sub

    <Fact>
    Public Sub ParametrosGravados_LidosDeVoltaDaoOsMesmosValores()
        Dim gravado = Parametros()
        ' SMTP_SSL False and the two extra lists cover values that Parametros() leaves at their
        ' defaults.
        gravado.SMTP_SSL = False
        gravado.ImpressaoEspLevDireto = New List(Of String) From {"zebra", "hp"}
        gravado.AprovacaoFreteClienteContas = New List(Of String) From {"c1"}
        dalConfiguracao.GetInstance().Inserir(gravado)
        ' The recorded inserts are replayed as the ver_Configuracoes rows, so Parametros reads
        ' exactly what Inserir wrote.
        Dim t = Tabela("Propriedade:String,Valor:String")
        For Each c In Servidor.Chamadas.Where(Function(x) x.Procedimento = "Inserir_Configuracao")
            t.Rows.Add(c.Valor("Propriedade"), c.Valor("Valor"))
        Next
        Responder("ver_Configuracoes", t)

        Dim lido = dalConfiguracao.GetInstance().Parametros()
        Assert.Equal("ver_Configuracoes", Procedimentos().Last())
        ' Every property must survive the round trip. Lists are compared by sequence, and other
        ' values by Equals.
        For Each prop In GetType(clsParametros).GetProperties()
            Dim esperado = prop.GetValue(gravado), obtido = prop.GetValue(lido)
            If TypeOf esperado Is List(Of String) Then
                Assert.True(CType(esperado, List(Of String)).SequenceEqual(CType(obtido, List(Of String))), prop.Name)
            Else
                Assert.True(Equals(esperado, obtido), $"{prop.Name}: {esperado} <> {obtido}")
            End If
        Next
    End Sub

    <Fact>
    Public Sub Parametros_ChavesPorNomeSemMaiusculas_NaoGravadosEFaltantes()
        ' Keys arrive in mixed casing, and list values come back lowercased: for example, "C1;c2"
        ' becomes {"c1","c2"}. The decimal is written in the current culture.
        Responder("ver_Configuracoes", Tabela("Propriedade:String,Valor:String",
                  {"smtp_ssl", "false"}, {"SMTP_PORT", "25"}, {"ImpressaoEspLevDireto", "Zebra;HP"}, {"AprovacaoFreteClienteContas", "C1;c2"},
                  {"PastaTabelas", "/t"}, {"Seguro_Nacional_Valor_Minimo", 2.5D.ToString()}))
        Dim p = dalConfiguracao.GetInstance().Parametros()
        Assert.True(p.SMTP_SSL)
        Assert.Equal(25, p.SMTP_Port)
        Assert.Equal({"zebra", "hp"}, p.ImpressaoEspLevDireto)
        Assert.Equal({"c1", "c2"}, p.AprovacaoFreteClienteContas)
        Assert.Equal("/t", p.PastaTabelas)
        Assert.Equal(2.5D, p.Seguro_Nacional_Valor_Minimo)
        ' Missing keys give Nothing for strings and empty lists for the list settings.
        Assert.Null(p.SMTP_Server)
        Assert.Empty(p.UPS_Contas)
        Assert.Empty(p.Envialia_Contas)
    End Sub

    <Fact>
    Public Sub UmaConfiguracao_Inserir_Alterar_Eliminar_Ficha_Lista()
        Dim dal = dalConfiguracao.GetInstance()
        ' An empty Valor is sent as Nothing.
        dal.Inserir(New clsConfiguracao With {.Propriedade = "Serie", .Valor = ""})
        Recebeu("Inserir_Configuracao", "Propriedade", "Serie", "Valor", Nothing)
        dal.Alterar(New clsConfiguracao With {.Propriedade = "Serie", .Valor = "A"})
        Recebeu("Alterar_Configuracao", "Propriedade", "Serie", "Valor", "A")
        dal.Eliminar("Serie")
        Recebeu("Eliminar_Configuracao", "Propriedade", "Serie")

        Responder("ver_Configuracao", Tabela("Propriedade:String,Valor:String", {"Serie", "A"}, {"Filial", Nothing}))
        ' Ficha sends the name as given and finds "Serie" ignoring case. A name with no row gives
        ' Nothing.
        Assert.Equal("A", dal.Ficha("serie").Valor)
        Recebeu("ver_Configuracao", "Propriedade", "serie")
        Assert.Null(dal.Ficha("TipoDoc"))
        ' Lista keeps every row in order, and a NULL Valor stays Nothing.
        Dim lista = dal.Lista()
        Assert.Equal({"Serie", "Filial"}, lista.Select(Function(c) c.Propriedade))
        Assert.Null(lista(1).Valor)
    End Sub
End Class
