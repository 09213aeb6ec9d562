Public Class Entidade
    Public Property Servicos As Object
    Public Property ContasExternas As Object
    Public Property Utilizadores As Object
    Public Property FichaDataBase As Object
    Public Property LinksDataBase As Object
    Public Property DiasRecolha As Object
    Public Property Nome As Object
    Public Property Morada As Object
    Public Property NIF As Object
    Public Property Particular As Object
    Public Property AreasNegocio As Object
    Public Property Moradas As Object
    Public Property Reunioes As Object
    Public Property Tabelas As Object
End Class
