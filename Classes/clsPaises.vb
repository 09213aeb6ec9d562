''' <summary>
''' Holds a country with invoice, guide and EU flags and its VAT rule code.
''' </summary>
Public Class clsPaises
    Public Property Pais As String
    Public Property Nome As String
    Public Property Factura As Boolean
    Public Property Guia As Boolean
    Public Property Regra_Iva As String
    Public Property UE As Boolean
End Class
