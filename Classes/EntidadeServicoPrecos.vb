Public Class EntidadeServicoPrecos
    Public Property Tipos As Object
    Public Property CustosAdicionais As Object
    Public Property Volumetria As Object
    Public Property TaxaCombustivel As Object
    Public Property TipoVolumesExtras As Object
    Public Property Servico As Object
    Public Property ServicoNome As Object
End Class
