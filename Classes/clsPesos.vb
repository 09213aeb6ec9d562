''' <summary>
''' Holds a package weight for one service and package type.
''' </summary>
Public Class clsPesos
    Public Property Servico As String
    Public Property Pacote As String
    Public Property Peso As Decimal
End Class
