''' <summary>
''' Maps a country to a zone for a service and client.
''' </summary>
Public Class clsZonas_Paises
    Public Property Servico As String
    Public Property Zona As String
    Public Property Pais As String
    Public Property Cliente As String
End Class
