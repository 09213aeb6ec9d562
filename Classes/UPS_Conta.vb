''' <summary>
''' Conta code and display name, same shape as the other Conta classes.
''' </summary>
Public Class UPS_Conta
    Public Property Conta As String
    Public Property Nome As String
End Class
