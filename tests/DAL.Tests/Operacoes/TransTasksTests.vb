Imports Classes
Imports DAL

Public Class TransTasksTests
    Inherits TesteServidor

    ''' <summary>
    ''' Fixed key, so the assertions below can compare ids and look for its text form inside the XML
    ''' that Gravar sends.
    ''' </summary>
    Private Shared ReadOnly G1 As New Guid("11111111-1111-1111-1111-111111111111")

    ''' <summary>
    ''' The second row has an empty Guid and a null Erro. Lista is expected to map that null to
    ''' Nothing. ListaPendentes and Historico reuse this table, and Historico's expected Count of 2
    ''' relies on both rows coming back.
    ''' </summary>
    Private Shared Function Tasks() As DataTable
        Return Tabela("Id:Guid,Erro:String", {G1, "sem rede"}, {Guid.Empty, Nothing})
    End Function

    <Fact>
    Public Sub Lista_Tipos()
        ' Lista keeps the reply's row order: row 0 is G1 with its error text, and row 1 has no
        ' error.
        Responder("getTasks", Tasks())
        Dim lista = TransTasks.GetInstance().Lista()
        Assert.Equal(G1, lista(0).Id)
        Assert.Equal("sem rede", lista(0).Erro)
        Assert.Null(lista(1).Erro)

        ' Tipos maps each row to an object. Only the Descricao values are compared, and they must
        ' stay in reply order.
        Responder("getTransTalkTipos", Tabela("Tipo:String,Descricao:String", {"F", "Faturacao"}, {"S", "Sms"}))
        Assert.Equal({"Faturacao", "Sms"}, TransTasks.GetInstance().Tipos().Select(Function(t) t.Descricao))
    End Sub

    <Fact>
    Public Sub ListaPendentes_Historico_EstadoETipoVaziosVaoNulos()
        Responder("getTasksPendentes", Tasks())
        ' Estado is left unset and Tipo is an empty string. The expected call below shows that
        ' both reach the server as Nothing, while Dia passes through unchanged.
        Dim pesquisa As New PesquisaTransTalkPendentes With {.Dia = #2026-04-01#, .Tipo = ""}
        Assert.Equal(G1, TransTasks.GetInstance().ListaPendentes(pesquisa)(0).Id)
        Recebeu("getTasksPendentes", "Dia", #2026-04-01#, "Estado", Nothing, "Tipo", Nothing)

        Responder("getTransTalkTasksDia", Tasks())
        ' The same search object is reused with Estado and Tipo now filled in. The expected call
        ' shows that non-empty values are sent as they are.
        pesquisa.Estado = 2 : pesquisa.Tipo = "Sms"
        Assert.Equal(2, TransTasks.GetInstance().Historico(pesquisa).Count)
        Recebeu("getTransTalkTasksDia", "Dia", #2026-04-01#, "Estado", 2, "Tipo", "Sms")
    End Sub

    <Fact>
    Public Sub Gravar_Execucao_Reset_Arquivar_Agendar()
        Dim t As New Task With {.Id = G1}
        TransTasks.GetInstance().Gravar(t)
        ' Gravar sends the whole Task serialized to XML in the "task" parameter. Only the Id
        ' element is checked here.
        Assert.Contains("<Id>11111111-1111-1111-1111-111111111111</Id>", CStr(Chamada("GravarTransTalkTask").Valor("task")))
        TransTasks.GetInstance().RegistarInicioExecucao(G1)
        Recebeu("RegistarInicioTask", "ID", G1)
        TransTasks.GetInstance().RegistarExecucao(t)
        ' RegistarExecucao takes both the ID and the Erro from the task. Erro was never set, so
        ' Nothing is expected.
        Recebeu("RegistarResultadoTask", "ID", G1, "Erro", Nothing)
        TransTasks.GetInstance().Reset(G1, "ana")
        Recebeu("ResetTransTalkTask", "Id", G1, "Operador", "ana")
        TransTasks.GetInstance().Arquivar(G1, "rui")
        Recebeu("ArquivarTransTalkTask", "Id", G1, "Operador", "rui")
        TransTasks.GetInstance().AgendarTasks()
        ' AgendarTasks is checked only by finding a call with no parameters at all.
        Assert.Empty(Chamada("AgendarTasks").Parametros)
    End Sub

    <Fact>
    Public Sub Schedules()
        Responder("getTasksSchedule", Tabela("ID:Guid", {G1}, {Guid.Empty}))
        Dim lista = TransTasks.GetInstance().ListaTalksSchedule("")
        Recebeu("getTasksSchedule", "Tipo", Nothing)

        ' The schedule is serialized to XML in a parameter also named "task", and only the Tipo
        ' element is checked.
        TransTasks.GetInstance().GravarTransTalkSchedule(New TalkSchedule With {.Tipo = "Sms"})
        Assert.Contains("<Tipo>Sms</Tipo>", CStr(Chamada("GravarTransTalkSchedule").Valor("task")))
        ' The ID comes from the first row mapped by ListaTalksSchedule, so this checks both the
        ' mapping and the pass-through of the ID.
        TransTasks.GetInstance().ExecutarTransTalkSchedule(lista(0).ID, "ana")
        Recebeu("ExecutarTransTalkSchedule", "ID", G1, "Operador", "ana")
        TransTasks.GetInstance().DuplicarTransTalkSchedule(G1, "rui")
        Recebeu("DuplicarTransTalkSchedule", "ID", G1, "Operador", "rui")
        TransTasks.GetInstance().EliminarTransTalkSchedule(G1, "eva")
        Recebeu("EliminarTransTalkSchedule", "ID", G1, "Operador", "eva")
    End Sub

    <Fact>
    Public Sub FinalizarFaturacao_EnviarSms()
        TransTasks.GetInstance().FinalizarFaturacao("ana")
        Recebeu("FinalizarFaturacao", "Operador", "ana")
        ' The phone number and message are passed unchanged as two separate parameters.
        TransTasks.GetInstance().EnviarSms("912345678", "Olá")
        Recebeu("EnviarSMS", "Telefone", "912345678", "Mensagem", "Olá")
    End Sub
End Class
