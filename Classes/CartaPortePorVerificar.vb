Public Class CartaPortePorVerificar
    Public Property CartaPorte As Object
    Public Property Data As Object
    Public Property TotalKgs As Object
    Public Property TotalPacotes As Object
End Class
