''' <summary>
''' Groups CartaPortePorVerificar entries under one client string.
''' </summary>
Public Class ClientesPorVerificar
    Public Property Cliente As String
    Public Property CartasPorte As List(Of CartaPortePorVerificar)
End Class
