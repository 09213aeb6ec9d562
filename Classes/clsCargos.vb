''' <summary>
''' Holds a single role name in its one string property, Cargo.
''' </summary>
Public Class clsCargos
    Public Property Cargo As String
End Class
