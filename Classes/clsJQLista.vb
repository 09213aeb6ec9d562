''' <summary>
''' Wraps one page of results: page, records and total counts, plus an untyped rows value.
''' </summary>
Public Class clsJQLista
    Public Property page As Integer
    Public Property records As Integer
    Public Property total As Integer
    Public Property rows As Object
End Class
