Public Class clsEtiquetaDevolucao
End Class
