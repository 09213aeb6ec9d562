Public Class clsEstafetasEntregasCOD
End Class
