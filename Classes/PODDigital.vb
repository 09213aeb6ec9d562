''' <summary>
''' Assinatura and Prova_Entrega strings for a CartaPorte by Guid, Serie and number.
''' </summary>
Public Class PODDigital
    Public Property ID As Guid
    Public Property Serie As String
    Public Property Carta_Porte As Integer
    Public Property Assinatura As String
    Public Property Prova_Entrega As String
End Class
