''' <summary>
''' Zone of a service, defined by country and postal-code lists, with optional Long key.
''' </summary>
Public Class ServicoZona
    Public Property Servico As String
    Public Property Zona As String
    Public Property ServicoZona As Long?
    Public Property Paises As List(Of clsPaises)
    Public Property CodigosPostais As List(Of String)
End Class
