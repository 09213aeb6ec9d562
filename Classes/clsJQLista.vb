Public Class clsJQLista
    Public Property page As Object
    Public Property records As Object
    Public Property total As Object
    Public Property rows As Object
End Class
