Public Class clsConfiguracao
    Public Property Propriedade As Object
    Public Property Valor As Object
End Class
