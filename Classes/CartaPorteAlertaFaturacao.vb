Public Class CartaPorteAlertaFaturacao
    Public Property CartaPorte As Object
    Public Property Alerta As Object
    Public Property Operador As Object
    Public Property Observacoes As Object
End Class
