Public Class clsEtiqueta
    Public Property Carta_Porte As Object
    Public Property Pacote As Object
    Public Property Etiqueta As Object
    Public Property Carta_Porte_Ext As Object
    Public Property Tipo As Object
End Class
