Public Class EntidadeContaExterna
End Class
