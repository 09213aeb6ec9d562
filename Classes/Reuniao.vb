Public Class Reuniao
    Public Property Reuniao As Guid
    Public Property DataReuniao As Date
    Public Property Novo As Boolean
End Class
