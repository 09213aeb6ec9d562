''' <summary>
''' Entry method code paired with its description.
''' </summary>
Public Class MetodoEntrada
    Public Property Metodo As String
    Public Property Descricao As String
End Class
