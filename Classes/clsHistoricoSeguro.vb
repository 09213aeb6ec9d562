Public Class clsHistoricoSeguro
End Class
