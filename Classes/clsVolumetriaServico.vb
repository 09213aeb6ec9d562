''' <summary>
''' Holds one service's volumetric value.
''' </summary>
Public Class clsVolumetriaServico
    Public Property Servico As String
    Public Property Volumetria As Decimal
End Class
