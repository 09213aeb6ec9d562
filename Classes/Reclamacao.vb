''' <summary>
''' Reclamacao with Integer number and Guid Id, closing notes, operator, TipoReclamacao, package
''' type, attachment list and a Novo flag.
''' </summary>
Public Class Reclamacao
    Public Property Numero As Integer
    Public Property Novo As Boolean
    Public Property Id As Guid
    Public Property ObservacoesFecho As String
    Public Property Operador As String
    Public Property Tipo As TipoReclamacao
    Public Property TipoEmbalagem As clsTipos_Pacote
    Public Property Anexos As List(Of ReclamacaoAnexo)
End Class
