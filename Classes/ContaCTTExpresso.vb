Public Class ContaCTTExpresso
End Class
