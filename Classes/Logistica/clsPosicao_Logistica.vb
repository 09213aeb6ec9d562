Namespace Logistica
    Public Class clsPosicao_Logistica
        Public Property Descricao As Object
        Public Property Posicao_Logistica As Object
    End Class
End Namespace
