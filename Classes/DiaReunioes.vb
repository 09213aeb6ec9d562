Public Class DiaReunioes
    Public Property Dia As Object
    Public Property Reunioes As Object
End Class
