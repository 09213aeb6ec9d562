Public Class EntradaCaixaErro
End Class
