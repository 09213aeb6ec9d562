Public Class ServicoZona
    Public Property ServicoZona As Object
    Public Property Paises As Object
    Public Property CodigosPostais As Object
End Class
