Public Class clsRegras_Iva
    Public Property Codigo As Object
    Public Property Descricao As Object
    Public Property IVA As Object
End Class
