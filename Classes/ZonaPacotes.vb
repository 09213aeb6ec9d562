Public Class ZonaPacotes
    Public Property Zona As Object
    Public Property Nome As Object
End Class
