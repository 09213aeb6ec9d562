''' <summary>
''' Pairs a Byte alert code, so 0 to 255, with its description.
''' </summary>
Public Class AlertaFaturacao
    Public Property Alerta As Byte
    Public Property Descricao As String
End Class
