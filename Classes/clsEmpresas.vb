''' <summary>
''' Holds a company's code and name, plus an Ativo flag.
''' </summary>
Public Class clsEmpresas
    Public Property Empresa As String
    Public Property Nome As String
    Public Property Ativo As Boolean
End Class
