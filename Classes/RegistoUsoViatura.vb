Public Class RegistoUsoViatura
    Public Property Viatura As Object
    Public Property Operador As Object
    Public Property Data As Object
    Public Property KMs As Object
    Public Property Inicio As Object
End Class
