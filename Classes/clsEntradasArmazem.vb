Public Class clsEntradasArmazem
    Public Property CartaPorte As Object
    Public Property Servico As Object
    Public Property Data As Object
    Public Property Estado As Object
    Public Property NomeRemetente As Object
    Public Property NomeDestinatario As Object
    Public Property CidadeDestinatario As Object
    Public Property Tipo_Pacote As Object
    Public Property Total_Pacotes As Object
    Public Property Total_Kgs As Object
    Public Property Serie As Object
    Public Property Carta_Porte As Object
    Public Property Rota As Object
    Public Property Descricao As Object
    Public Property Estafeta As Object
    Public Property CodigoPostalDestino As Object
    Public Property Operador As Object
    Public Property FilialDestino As Object
    Public Property Plataforma As Object
    Public Property Estados As Object
End Class
