Public Class clsServico_Pacotes
    Public Property Servico As Object
    Public Property Pacotes As Object
End Class
