Imports DAL
Imports Classes

Public Class RegistoClientesTests
    Inherits TesteServidor

    Private Shared ReadOnly Id As Guid = New Guid("5b1f0c2e-8d1a-4f4e-9a57-0c6f3e2d1a10")

    Private Shared Function Registos() As DataTable
        Return Tabela("ID:Guid,Nome:String,Morada:String,CodigoPostal:String,Localidade:String,Pais:String,Telefone:String,email:String,Contacto:String,Data:DateTime,NIF:String,Particular:Boolean",
                      {Id, "Ana", "Rua A", "1000", "Lisboa", "PT", Nothing, "a@x.pt", Nothing, #2026-03-01#, "123", True},
                      {Guid.NewGuid(), "Rui", Nothing, Nothing, Nothing, "PT", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing})
    End Function

    <Fact>
    Public Sub Escrita_IdGuidOuNull()
        Dim dal = dalRegisto_Clientes.GetInstance()
        dal.Inserir(New clsRegisto_Clientes With {.Nome = "Ana", .email = "", .Data = #2026-03-01#})
        ' No ID gives a Nothing ID parameter, the empty email is sent as Nothing, and the unset
        ' NIF also arrives as Nothing.
        Recebeu("Inserir_Registo_Cliente", "ID", Nothing, "Nome", "Ana", "email", Nothing, "Data", #2026-03-01#, "NIF", Nothing)
        dal.Alterar(New clsRegisto_Clientes With {.ID = Id.ToString(), .NIF = "123", .Data = #2026-03-02#})
        ' The text ID is expected to be sent as a Guid, and the unset Nome as Nothing.
        Recebeu("Alterar_Registo_Cliente", "ID", Id, "Nome", Nothing, "NIF", "123", "Data", #2026-03-02#)
        dal.Eliminar(Id.ToString())
        Recebeu("Eliminar_Registo_Cliente", "ID", Id)
    End Sub

    <Fact>
    Public Sub ListaEFicha_IdGuidEmTexto()
        Responder("ver_Registo_Clientes", Registos())
        Dim lista = dalRegisto_Clientes.GetInstance().Lista()
        Assert.Equal(Id.ToString(), lista(0).ID)
        Assert.Equal(#2026-03-01#, lista(0).Data)
        ' A null Particular column is expected to read as False.
        Assert.False(lista(1).Particular)

        Responder("ver_Registo_Cliente", Registos())
        Dim ficha = dalRegisto_Clientes.GetInstance().Ficha(Id.ToString())
        Assert.Equal(Id.ToString(), ficha.ID)
        Assert.True(ficha.Particular)
        Recebeu("ver_Registo_Cliente", "ID", Id)
        ' A lookup for Guid.Empty is expected to return Nothing.
        Assert.Null(dalRegisto_Clientes.GetInstance().Ficha(Guid.Empty.ToString()))
    End Sub

    <Fact>
    Public Sub ExisteRegistos()
        ' Without a registered table, Existe_Registos is expected to return False; any returned
        ' rows make it True.
        Assert.False(dalRegisto_Clientes.GetInstance().Existe_Registos())
        Responder("ver_Registo_Clientes", Registos())
        Assert.True(dalRegisto_Clientes.GetInstance().Existe_Registos())
    End Sub
End Class
