Namespace Logistica
    Public Class clsLocalizadorCaixas
        Public Property Localizador As Object
        Public Property Caixas As Object
    End Class
End Namespace
