''' <summary>
''' Maps a postal code and country to a provenance, zone and terminal.
''' </summary>
Public Class clsMencad
    Public Property Codigo_Postal As String
    Public Property Procedencia As String
    Public Property Zona As String
    Public Property Terminal As String
    Public Property Pais As String
End Class
