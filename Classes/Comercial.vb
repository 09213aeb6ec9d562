''' <summary>
''' Pairs a Guid, the same type as Reuniao.Comercial, with a name.
''' </summary>
Public Class Comercial
    Public Property Comercial As Guid
    Public Property Nome As String
End Class
