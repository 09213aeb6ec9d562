Public Class Recolha
    Public Property MoradaEntrega As Object
    Public Property MoradaRecolha As Object
    Public Property Volumes As Object
    Public Property Estados As Object
    Public Property ID As Object
    Public Property ServicoMarcado As Object
    Public Property CartaPorteExt As Object
    Public Property RecolhaExt As Object
    Public Property Operador As Object
    Public Property NCaixasMarcadas As Object
    Public Property Recolha As Object
    Public Property Novo As Object
End Class
