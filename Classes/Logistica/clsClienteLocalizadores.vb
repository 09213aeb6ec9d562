Namespace Logistica
    Public Class clsClienteLocalizadores
        Public Property Cliente As Object
        Public Property Localizadores As Object
        Public Property Nome As Object
    End Class
End Namespace
