Public Class CartaPorteEmpresa
    Public Property CartaPorte As Object
    Public Property Empresa As Object
    Public Property Servico As Object
    Public Property NumeroExterno As Object
    Public Property Recolha As Object
End Class
