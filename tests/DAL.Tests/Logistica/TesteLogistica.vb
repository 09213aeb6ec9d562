''' <summary>Shared keys and the box row shape for the logistics tests.</summary>
Public MustInherit Class TesteLogistica
    Inherits TesteServidor

    ''' <summary>
    ''' Fixed GUIDs shared by the logistics tests; Caixas below uses G3 as the PedidoExpedicao of
    ''' every row it builds.
    ''' </summary>
    Protected Shared ReadOnly G1 As New Guid("11111111-1111-1111-1111-111111111111")
    Protected Shared ReadOnly G2 As New Guid("22222222-2222-2222-2222-222222222222")
    Protected Shared ReadOnly G3 As New Guid("33333333-3333-3333-3333-333333333333")

    ''' <summary>Box rows as ver_Caixas/ver_Caixa give them, each from {Caixa, Cliente, Localizador, Numero, Posicao_Logistica, Cliente_Final}.</summary>
    Protected Shared Function Caixas(ParamArray l()() As Object) As DataTable
        ' Each six-value input becomes a full 22-column row. Caixa, Cliente, Localizador, Numero,
        ' Posicao_Logistica and Cliente_Final come from x(0) to x(5), and the other columns are
        ' derived or fixed. For example, {G1, "C1", "L1", 5, "P", "F"} gives ClienteNome "Nome
        ' C1", Descricao "Prat 5", Nome "Final 5" and BarCode "B5". Data_Saida, PackingList and
        ' PedidoCliente stay empty.
        Return Tabela("Caixa:Guid,Cliente:String,ClienteNome:String,Localizador:String,Numero:Int32,Posicao_Logistica:String,Descricao:String," &
                      "Data_Entrada:DateTime,Data_Saida:DateTime,Encomenda:String,Fornecedor:String,Cliente_Final:String,Nome:String,Palete:String," &
                      "PackingList:String,BarCode:String,PedidoCliente:String,Observacoes:String,PedidoExpedicao:Guid,PedidoExpedicaoReferencia:String,Itens:String,DataPicagem:DateTime",
                      l.Select(Function(x) New Object() {x(0), x(1), "Nome " & x(1), x(2), x(3), x(4), "Prat " & x(3), #2026-01-02#, Nothing, "E1", "F1",
                                                         x(5), "Final " & x(3), "PAL", Nothing, "B" & x(3), Nothing, "obs", G3, "REF", "it", #2026-01-03#}).ToArray())
    End Function
End Class
