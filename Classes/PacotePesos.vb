''' <summary>
''' Package with a PesoPreco list; ServicoPacote, PrecoAdicional and ValorMinimoVolume are nullable
''' and stay Nothing when unset.
''' </summary>
Public Class PacotePesos
    Public Property Pacote As String
    Public Property Nome As String
    Public Property ServicoPacote As Long?
    Public Property PrecoAdicional As Decimal?
    Public Property ValorMinimoVolume As Decimal?
    Public Property Pesos As List(Of PesoPreco)
End Class
