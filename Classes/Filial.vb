''' <summary>
''' Filial code and name with two clsMorada values, Morada and Centro.
''' </summary>
Public Class Filial
    Public Property Filial As String
    Public Property Nome As String
    Public Property Morada As clsMorada
    Public Property Centro As clsMorada
End Class
