''' <summary>
''' Meeting linking a Comercial Guid to an Entidade Guid, with date, type, method and a Novo flag.
''' </summary>
Public Class Reuniao
    Public Property Reuniao As Guid
    Public Property DataReuniao As Date
    Public Property Comercial As Guid
    Public Property Entidade As Guid
    Public Property Tipo As String
    Public Property Metodo As String
    Public Property Novo As Boolean
End Class
