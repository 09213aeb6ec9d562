''' <summary>
''' Opcao code with a Decimal value for one user.
''' </summary>
Public Class UtilizadorOpcao
    Public Property Opcao As String
    Public Property Valor As Decimal
End Class
