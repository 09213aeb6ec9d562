Namespace Logistica
    ''' <summary>
    ''' One Localizador with its boxes; Caixas starts as an empty list.
    ''' </summary>
    Public Class clsLocalizadorCaixas
        Public Property Localizador As String
        Public Property Caixas As New List(Of clsCaixa)
    End Class
End Namespace
