''' <summary>
''' Holds the name of one service linked to a client.
''' </summary>
Public Class clsClienteServico
    Public Property Servico As String
End Class
