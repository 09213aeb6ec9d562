''' <summary>
''' Rota code with a RotaTipos kind, Filial and description.
''' </summary>
Public Class Rota
    Public Property Rota As String
    Public Property Tipo As RotaTipos
    Public Property Filial As String
    Public Property Descricao As String
End Class
