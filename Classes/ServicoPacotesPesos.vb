Public Class ServicoPacotesPesos
    Public Property ServicoPacote As Long?
    Public Property Pesos As List(Of Decimal)
End Class
