Public Class clsCargos
    Public Property Cargo As Object
End Class
