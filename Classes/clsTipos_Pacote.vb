''' <summary>
''' Holds a package type with its description and its UPS code.
''' </summary>
Public Class clsTipos_Pacote
    Public Property Pacote As String
    Public Property Descricao As String
    Public Property Codigo_UPS As String
End Class
