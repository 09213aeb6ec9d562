''' <summary>
''' Holds a service and its package types as one string.
''' </summary>
Public Class clsServico_Pacotes
    Public Property Servico As String
    Public Property Pacotes As String
End Class
