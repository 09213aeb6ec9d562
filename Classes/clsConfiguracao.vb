''' <summary>
''' Holds one configuration entry as a name and value, both strings.
''' </summary>
Public Class clsConfiguracao
    Public Property Propriedade As String
    Public Property Valor As String
End Class
