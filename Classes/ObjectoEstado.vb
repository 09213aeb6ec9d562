''' <summary>
''' One dated RecolhaEstados value with operator and Motivo text.
''' </summary>
Public Class ObjectoEstado
    Public Property Estado As RecolhaEstados
    Public Property Data As Date
    Public Property Operador As String
    Public Property Motivo As String
End Class
