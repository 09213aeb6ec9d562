Public Class GoExpressPOD
End Class
