Namespace Logistica
    ''' <summary>
    ''' Template descriptor holding a model code, type string and name.
    ''' </summary>
    Public Class LogisticaModeloFicheiro
        Public Property Modelo As String
        Public Property Tipo As String
        Public Property Nome As String
    End Class
End Namespace
