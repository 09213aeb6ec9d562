''' <summary>
''' Holds one email address with three flags: Entregue, Envio and Erro.
''' </summary>
Public Class clsEmailQuantumView
    Public Property Email As String
    Public Property Entregue As Boolean
    Public Property Envio As Boolean
    Public Property Erro As Boolean
End Class
