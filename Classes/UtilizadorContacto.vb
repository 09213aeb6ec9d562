''' <summary>
''' Contact by Funcao with name, email, phone and an Ativo flag.
''' </summary>
Public Class UtilizadorContacto
    Public Property Funcao As String
    Public Property Nome As String
    Public Property Email As String
    Public Property Telefone As String
    Public Property Ativo As Boolean
End Class
