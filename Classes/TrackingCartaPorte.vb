''' <summary>
''' View of a CartaPorte: postal code, reference, client and its clsCP_Estados history list.
''' </summary>
Public Class TrackingCartaPorte
    Public Property CartaPorte As String
    Public Property CodigoPostal As String
    Public Property Referencia As String
    Public Property Cliente As String
    Public Property Estados As List(Of clsCP_Estados)
End Class
