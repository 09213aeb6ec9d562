''' <summary>
''' Attachment of a Reclamacao Guid; Anexo is Guid? and may be Nothing.
''' </summary>
Public Class ReclamacaoAnexo
    Public Property Anexo As Guid?
    Public Property Operador As String
    Public Property Reclamacao As Guid
    Public Property Nome As String
    Public Property Caminho As String
End Class
