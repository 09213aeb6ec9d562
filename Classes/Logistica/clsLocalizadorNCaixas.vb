Namespace Logistica
    ''' <summary>
    ''' Requested box count per Localizador and client order; Caixas is Nothing until assigned.
    ''' </summary>
    Public Class clsLocalizadorNCaixas
        Public Property Localizador As String
        Public Property NCaixas As Integer
        Public Property PedidoCliente As String
        Public Property Caixas As List(Of clsCaixa)
    End Class
End Namespace
