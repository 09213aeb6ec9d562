''' <summary>
''' Pairs a date with an Integer count of Reunioes.
''' </summary>
Public Class DiaReunioes
    Public Property Dia As Date
    Public Property Reunioes As Integer
End Class
