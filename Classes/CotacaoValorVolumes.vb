''' <summary>
''' One volume-type line of a quote, repeating its service code.
''' </summary>
Public Class CotacaoValorVolumes
    Public Property Servico As String
    Public Property TipoVolume As String
    Public Property Valor As Decimal
End Class
