Public Class clsEstados
    Public Property Estado As Object
End Class
