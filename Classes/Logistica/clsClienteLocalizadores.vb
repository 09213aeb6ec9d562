Namespace Logistica
    ''' <summary>
    ''' A client's boxes grouped by Localizador; the list is created empty on construction.
    ''' </summary>
    Public Class clsClienteLocalizadores
        Public Property Cliente As String
        Public Property Localizadores As New List(Of clsLocalizadorCaixas)
        Public Property Nome As String
    End Class
End Namespace
