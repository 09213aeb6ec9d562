Public Class ClientesPorVerificar
    Public Property Cliente As Object
    Public Property CartasPorte As Object
End Class
