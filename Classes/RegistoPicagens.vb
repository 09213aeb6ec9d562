Public Class RegistoPicagens
    Public Property CartasPorte As Object
    Public Property Invalidas As Object
    Public Property Erros As Object
End Class
