''' <summary>
''' One package entry of CartaPorteRecolhida, identified by Guid and barcode.
''' </summary>
Public Class CartaPorteRecolhidaPacote
    Public Property ID As Guid
    Public Property BarCode As String
End Class
