Public Class ServicoPacotesPesos
    Public Property ServicoPacote As Object
    Public Property Pesos As Object
End Class
