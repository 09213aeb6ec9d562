''' <summary>
''' Holds a service type code and its description.
''' </summary>
Public Class clsTipo_Servico
    Public Property Tipo As String
    Public Property Descricao As String
End Class
