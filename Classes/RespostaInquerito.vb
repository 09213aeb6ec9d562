''' <summary>
''' A client string paired with its Resposta text.
''' </summary>
Public Class RespostaInquerito
    Public Property Cliente As String
    Public Property Resposta As String
End Class
