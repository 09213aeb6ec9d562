Public Class clsCarta_Porte_Erro_Faturacao
    Public Property Carta_Porte As Object
    Public Property Serie As Object
    Public Property Utilizador As Object
    Public Property Cliente As Object
    Public Property Nome As Object
    Public Property Servico As Object
    Public Property NomeDestinatario As Object
    Public Property CidadeDestinatario As Object
    Public Property Seguimento_Observacoes As Object
    Public Property Data As Object
End Class
