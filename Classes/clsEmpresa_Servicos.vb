Public Class clsEmpresa_Servicos
    Public Property Empresa As Object
    Public Property Servico As Object
    Public Property Nome As Object
End Class
