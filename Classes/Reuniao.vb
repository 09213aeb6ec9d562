Public Class Reuniao
    Public Property Reuniao As Object
    Public Property DataReuniao As Object
    Public Property Novo As Object
End Class
