''' <summary>
''' Groups a client's contact and address data with its waybills. The As New initializer makes
''' Cartas_Porte start as an empty list, never Nothing. Incidencia is a separate flag kept at client
''' level.
''' </summary>
Public Class clsCliente_Cartas_Porte
    Public Property Username As String
    Public Property Nome As String
    Public Property Morada As String
    Public Property CP As String
    Public Property Cidade As String
    Public Property Pais As String
    Public Property Telefone As String
    Public Property Email As String
    Public Property Contacto As String
    Public Property Filial As String
    Public Property Cartas_Porte As New List(Of clsSCartas_Porte)
    Public Property Incidencia As Boolean
End Class
