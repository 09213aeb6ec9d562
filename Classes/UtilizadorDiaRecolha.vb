''' <summary>
''' Integer day with start and end times held as Date.
''' </summary>
Public Class UtilizadorDiaRecolha
    Public Property Dia As Integer
    Public Property HoraInicial As Date
    Public Property HoraFinal As Date
End Class
