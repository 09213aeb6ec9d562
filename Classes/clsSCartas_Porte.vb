''' <summary>
''' Extends the base waybill with a selection flag, a nullable pickup date, a Recolhida flag, a zone
''' and an incident flag.
''' </summary>
Public Class clsSCartas_Porte
    Inherits clsCartas_Porte

    Public Property Selecionada As Boolean
    Public Property DataRecolha As Date?
    Public Property Recolhida As Boolean
    Public Property Zona As String
    Public Property Incidencia As Boolean
End Class
