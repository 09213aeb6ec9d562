''' <summary>
''' Wraps one payment method string.
''' </summary>
Public Class MetodoPagamento
    Public Property Metodo As String
End Class
