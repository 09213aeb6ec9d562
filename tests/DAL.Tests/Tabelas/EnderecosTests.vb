Imports System.Data.SqlClient
Imports DAL
Imports Classes

Public Class EnderecosTests
    Inherits TesteServidor

    ''' <summary>
    ''' A fixed Guid lets the test compare the text form the DAL returns with the Guid value it
    ''' sends.
    ''' </summary>
    Private Shared ReadOnly Id As Guid = New Guid("0f8fad5b-d9cb-469f-a165-70867728950e")

    Private Shared Function Enderecos() As DataTable
        Return Tabela("ID_Endereco:Guid,Cliente:String,Codigo:String,Nome:String,Contacto:String,Telefone:String,Morada1:String,Morada2:String,CodigoPostal:String,Cidade:String,Pais:String,Email:String,USA_Estado:String,PaisNome:String,EstadoNome:String",
                      {Id, "C1", "CASA", "Ana", Nothing, Nothing, "Rua A", Nothing, "1000", "Lisboa", "PT", Nothing, Nothing, "Portugal", Nothing},
                      {Guid.NewGuid(), "C2", "EMP", "Rui", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, "US", Nothing, "CA", "EUA", "Califórnia"})
    End Function

    <Fact>
    Public Sub Inserir_SemIdOuComId_Alterar()
        Dim dal = dalEnderecos.GetInstance()
        Dim e As New clsEnderecos With {.Cliente = "C1", .Codigo = "CASA", .Nome = "Ana", .Morada2 = ""}
        dal.Inserir(e)
        ' Without an ID_Endereco, insertion goes through Inserir_Endereco and the ID parameter is
        ' expected to be Nothing; the empty Morada2 is sent as Nothing.
        Assert.Null(Recebeu("Inserir_Endereco", "Cliente", "C1", "Codigo", "CASA", "Morada2", Nothing).Valor("ID_Endereco"))
        e.ID_Endereco = Id.ToString()
        dal.Inserir(e)
        ' Once an ID is set, Inserir_Endereco_2 is used instead and the text ID is sent as a Guid.
        Recebeu("Inserir_Endereco_2", "ID_Endereco", Id, "Nome", "Ana")
        dal.Alterar(e)
        ' Alterar is expected to leave Cliente as Nothing even though the object carries "C1".
        Assert.Null(Recebeu("Alterar_Endereco", "ID_Endereco", Id, "Codigo", "CASA", "Morada2", Nothing).Valor("Cliente"))
    End Sub

    <Fact>
    Public Sub Eliminar_PorId_DoCliente_Todos()
        Dim dal = dalEnderecos.GetInstance()
        dal.Eliminar(Id.ToString())
        Recebeu("Eliminar_Endereco", "ID_Endereco", Id)
        dal.Eliminar_Todos("ana")
        ' Eliminar_Todos deletes by username through a different procedure than the single-ID
        ' delete.
        Recebeu("Eliminar_Endereco_Utilizador", "Username", "ana")

        Responder("EliminarClienteEndereco", Tabela("ID_Endereco:Guid,Cliente:String", {Id, "C1"}))
        dal.Eliminar(Id.ToString(), "C1")
        Recebeu("EliminarClienteEndereco", "ID_Endereco", Id, "Cliente", "C1")
        ' When the row returned for the ID belongs to another client, Eliminar is expected to
        ' throw a plain Exception with this message.
        Dim ex = Assert.Throws(Of Exception)(Sub() dal.Eliminar(Id.ToString(), "C2"))
        Assert.Equal("O endereço não foi encontrado!", ex.Message)
    End Sub

    <Fact>
    Public Sub InserirLista_ApagaOsDoUtilizadorEInsereCada_ParaNoErro()
        Dim lista As New List(Of clsEnderecos) From {New clsEnderecos With {.Codigo = "A", .ID_Endereco = "x"}, New clsEnderecos With {.Codigo = "B", .ID_Endereco = Id.ToString()}}
        ' The ID "x" is not a Guid, so a FormatException is expected; the user's addresses were
        ' already deleted first and nothing was inserted.
        Assert.Throws(Of FormatException)(Sub() dalEnderecos.GetInstance().Inserir_Lista(lista, "ana"))
        Assert.Equal({"Eliminar_Endereco_Utilizador"}, Procedimentos())

        lista(0).ID_Endereco = Nothing
        dalEnderecos.GetInstance().Inserir_Lista(lista, "ana")
        ' A clean run deletes the user's addresses again, then inserts each item in list order,
        ' choosing Inserir_Endereco or Inserir_Endereco_2 by whether it has an ID.
        Assert.Equal({"Eliminar_Endereco_Utilizador", "Eliminar_Endereco_Utilizador", "Inserir_Endereco", "Inserir_Endereco_2"}, Procedimentos())
        Recebeu("Inserir_Endereco", "Codigo", "A")
        Recebeu("Inserir_Endereco_2", "ID_Endereco", Id, "Codigo", "B")
    End Sub

    <Fact>
    Public Sub Lista_E_Fichas()
        Dim dal = dalEnderecos.GetInstance()
        For Each p In {"ver_Enderecos", "ver_Endereco", "ver_Endereco_Codigo", "getEnderecoCliente"}
            ' The same two-row table answers all four lookups, so each Ficha overload must pick
            ' out the row it asks for.
            Responder(p, Enderecos())
        Next
        Dim lista = dal.Lista("C1")
        ' Only the "C1" row is expected, with the Guid returned as text and PaisNome filled from
        ' the row.
        Assert.Equal(Id.ToString(), Assert.Single(lista).ID_Endereco)
        Assert.Equal("Portugal", lista(0).PaisNome)

        Assert.Equal("CASA", dal.Ficha(Id.ToString()).Codigo)
        Recebeu("ver_Endereco", "ID_Endereco", Id)
        Assert.Equal(Id.ToString(), dal.Ficha("C1", "CASA").ID_Endereco)
        ' "EMP" belongs to "C2", so the lookup for "C1" is expected to find nothing.
        Assert.Null(dal.Ficha("C1", "EMP"))
        Dim f = dal.Ficha("C1", Id)
        Assert.Equal(Id.ToString(), f.ID_Endereco)
        Assert.Equal("Rua A", f.Morada1)
        ' The Guid exists but belongs to "C1", so asking for it under "C2" is expected to return
        ' Nothing.
        Assert.Null(dal.Ficha("C2", Id))
    End Sub

    <Fact>
    Public Sub VerEnderecoID_TextoOuVazio()
        ' With no row available, VerEnderecoID is expected to return an empty string rather than
        ' Nothing.
        Assert.Equal("", dalEnderecos.GetInstance().VerEnderecoID("CASA", "ana"))
        Responder("Ver_Endereco_ID", Tabela("ID_Endereco:Guid,Codigo:String,Cliente:String", {Id, "CASA", "ana"}))
        Assert.Equal(Id.ToString(), dalEnderecos.GetInstance().VerEnderecoID("CASA", "ana"))
        Recebeu("Ver_Endereco_ID", "Codigo", "CASA", "Cliente", "ana")
    End Sub

    <Fact>
    Public Sub Load_SoAsColunasQueExistem()
        Dim t = Tabela("ID_Endereco:Guid,Cliente_Final:String,Nome:String,Pais:String", {Id, "C9", "Ana", Nothing})
        ' Load reads only the columns the row has; here Codigo is expected to come from
        ' Cliente_Final ("C9") and the null Pais becomes Nothing.
        Dim e = dalEnderecos.Load(t.Rows(0), "")
        Assert.Equal(Id.ToString(), e.ID_Endereco)
        Assert.Equal("C9", e.Codigo)
        Assert.Null(e.Pais)
        Assert.Null(dalEnderecos.Load(Nothing, ""))
        t.Rows.Add(Id, Nothing, "Rui", "PT")
        ' A null Cliente_Final is expected to give a Nothing Codigo rather than an empty string.
        Assert.Null(dalEnderecos.Load(t.Rows(1), "").Codigo)
    End Sub

    <Fact>
    Public Sub Moradas_InserirGravarAlterar_NaLigacaoDoChamador()
        Dim dal = dalMoradas.GetInstance()
        Dim m As New clsMorada With {.Nome = "Ana", .Telefone = "", .Pais = "PT"}
        ' The Moradas methods run on the caller's open connection and transaction, so the test
        ' owns the commit.
        Using cnn As New SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Dim tr = cnn.BeginTransaction()
            dal.Inserir(m, cnn, tr)
            ' Inserir is expected to send a Guid for Morada while leaving the object's own Morada
            ' unset, as the next assertion checks.
            Assert.IsType(Of Guid)(Recebeu("Inserir_Morada", "Nome", "Ana", "Telefone", Nothing, "Pais", "PT").Valor("Morada"))
            Assert.Null(m.Morada)
            m.Morada = Id
            dal.Gravar(m, cnn, tr)
            ' Gravar sends the now-set Morada Guid and turns the empty Telefone into Nothing.
            Recebeu("GravarMorada", "Morada", Id, "Nome", "Ana", "Telefone", Nothing)
            m.Nome = Nothing
            dal.Alterar(m, cnn, tr)
            Recebeu("Alterar_Morada", "Morada", Id, "Nome", Nothing, "Pais", "PT")
            tr.Commit()
        End Using
    End Sub

    <Fact>
    Public Sub Moradas_Eliminar_Lista_Ficha_Tipos()
        Dim dal = dalMoradas.GetInstance()
        dal.Eliminar(Id)
        Recebeu("Eliminar_Morada", "Morada", Id)

        Dim moradas = Tabela("Morada:Guid,Nome:String,Cidade:String", {Id, "Ana", "Lisboa"}, {Guid.NewGuid(), "Rui", Nothing})
        Responder("ver_Moradas", moradas)
        Dim lista = dal.Lista()
        ' Morada is a nullable Guid, so the expected value is typed Guid? for the comparison.
        Assert.Equal(Of Guid?)(Id, lista(0).Morada)
        Assert.Null(lista(1).Cidade)
        Responder("ver_Morada", moradas.Copy())
        Assert.Equal("Ana", dal.Ficha(Id).Nome)
        Recebeu("ver_Morada", "Morada", Id)

        Responder("getTiposMorada", Tabela("Tipo:Int32,Descricao:String", {1, "Entrega"}, {2, "Recolha"}))
        Assert.Equal({"Entrega", "Recolha"}, dal.TiposMorada().Select(Function(t) t.Descricao))
        ' The Int32 Tipo column is expected to be cast to the TiposMorada enum; the second row
        ' carries 2.
        Assert.Equal(CType(2, TiposMorada), dal.TiposMorada()(1).Tipo)
    End Sub
End Class
