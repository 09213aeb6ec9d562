Public Class CodigoPostalInterno
End Class
