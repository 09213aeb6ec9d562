Public Class clsCP_Estados
    Public Property Carta_Porte As Object
    Public Property Serie As Object
    Public Property Estado As Object
    Public Property Plataforma As Object
    Public Property Data As Object
    Public Property Operador As Object
    Public Property Observacoes As Object
End Class
