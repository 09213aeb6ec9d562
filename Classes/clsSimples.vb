''' <summary>
''' Holds a code and name pair. New() leaves both Nothing; New(Codigo, Nome) sets both.
''' </summary>
Public Class clsSimples
    Public Property Codigo As String
    Public Property Nome As String

    Public Sub New()
    End Sub

    Public Sub New(Codigo As String, Nome As String)
        Me.Codigo = Codigo
        Me.Nome = Nome
    End Sub
End Class
