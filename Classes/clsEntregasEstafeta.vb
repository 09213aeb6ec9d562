Public Class clsEntregasEstafeta
End Class
