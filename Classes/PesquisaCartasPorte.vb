''' <summary>
''' Search filter for CartasPorte: client, optional start and end dates, CartaPorte and reference,
''' with a Paginacao created on construction so it is never Nothing initially.
''' </summary>
Public Class PesquisaCartasPorte
    Public Property Paginacao As New Paginacao
    Public Property Cliente As String
    Public Property Data_Inicio As Date?
    Public Property Data_Fim As Date?
    Public Property CartaPorte As String
    Public Property Referencia As String
End Class

''' <summary>
''' Total item count and the current page number.
''' </summary>
Public Class Paginacao
    Public Property TotalItems As Integer
    Public Property PageNumber As Integer
End Class
