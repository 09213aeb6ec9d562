''' <summary>
''' Holds a service and its name for a return label.
''' </summary>
Public Class clsEtiquetaDevolucao
    Public Property Servico As String
    Public Property Nome As String
End Class
