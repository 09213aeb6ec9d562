''' <summary>
''' One account code string per external provider; any provider left unset stays Nothing.
''' </summary>
Public Class EntidadeContaExterna
    Public Property UPS_Conta As String
    Public Property GoExpressConta As String
    Public Property RedurConta As String
    Public Property CTTExpressoConta As String
    Public Property CodigoClienteEnvialia As String
    Public Property CodigoClienteTipsa As String
End Class
