''' <summary>
''' Account code and display name pair; no other data is carried.
''' </summary>
Public Class ContaEnvialia
    Public Property Conta As String
    Public Property Nome As String
End Class
