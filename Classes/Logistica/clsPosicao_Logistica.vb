Namespace Logistica
    ''' <summary>
    ''' Logistics position code paired with its description.
    ''' </summary>
    Public Class clsPosicao_Logistica
        Public Property Descricao As String
        Public Property Posicao_Logistica As String
    End Class
End Namespace
