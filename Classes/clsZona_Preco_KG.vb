Public Class clsZona_Preco_KG
    Public Property Servico As Object
    Public Property Zona As Object
    Public Property Cliente As Object
    Public Property Pacote As Object
    Public Property Preco_E As Object
    Public Property Preco_R As Object
End Class
