''' <summary>
''' Attachment of an Entidade Guid; Anexo is Guid?, so it may be Nothing.
''' </summary>
Public Class EntidadeAnexo
    Public Property Anexo As Guid?
    Public Property Entidade As Guid
    Public Property Tipo As String
    Public Property Nome As String
    Public Property Caminho As String
End Class
