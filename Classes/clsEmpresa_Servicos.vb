''' <summary>
''' Links a company code to a service and its name.
''' </summary>
Public Class clsEmpresa_Servicos
    Public Property Empresa As String
    Public Property Servico As String
    Public Property Nome As String
End Class
