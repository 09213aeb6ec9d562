Public Class clsCliente_Cartas_Porte
    Public Property Username As Object
    Public Property Nome As Object
    Public Property Morada As Object
    Public Property CP As Object
    Public Property Cidade As Object
    Public Property Pais As Object
    Public Property Telefone As Object
    Public Property Email As Object
    Public Property Contacto As Object
    Public Property Filial As Object
    Public Property Cartas_Porte As Object
    Public Property Incidencia As Object
End Class
