''' <summary>
''' Holds one package label, linked to a waybill Guid and package number.
''' </summary>
Public Class clsEtiqueta
    Public Property Carta_Porte As Guid
    Public Property Pacote As Short
    Public Property Etiqueta As String
    Public Property Carta_Porte_Ext As String
    Public Property Tipo As String
End Class
