Public Class RecolhaTransferencia
End Class
