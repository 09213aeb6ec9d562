Public Class ServicoZona
    Public Property ServicoZona As Long?
    Public Property Paises As List(Of clsPaises)
    Public Property CodigosPostais As List(Of String)
End Class
