''' <summary>
''' Lightweight Guid, code and name of an Entidade for listings.
''' </summary>
Public Class EntidadeLista
    Public Property Entidade As Guid
    Public Property Codigo As String
    Public Property Nome As String
End Class
