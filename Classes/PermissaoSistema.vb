''' <summary>
''' Wraps a single Integer permission code.
''' </summary>
Public Class PermissaoSistema
    Public Property Permissao As Integer
End Class
