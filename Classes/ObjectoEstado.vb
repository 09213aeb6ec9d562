Public Class ObjectoEstado
End Class
