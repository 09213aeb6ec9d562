Public Class clsServico_Cartas_Porte
    Public Property Servico As Object
    Public Property Cartas_Porte As Object
    Public Property Incidencia As Object
End Class
