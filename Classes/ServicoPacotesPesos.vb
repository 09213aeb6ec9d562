''' <summary>
''' List of Decimal weights for a package within a service; ServicoPacote optional.
''' </summary>
Public Class ServicoPacotesPesos
    Public Property Servico As String
    Public Property Pacote As String
    Public Property ServicoPacote As Long?
    Public Property Pesos As List(Of Decimal)
End Class
