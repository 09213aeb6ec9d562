''' <summary>
''' Zone with an optional ServicoZona key and its PacotePesos list.
''' </summary>
Public Class ZonaPacotes
    Public Property Zona As String
    Public Property Nome As String
    Public Property ServicoZona As Long?
    Public Property Pacotes As List(Of PacotePesos)
End Class
