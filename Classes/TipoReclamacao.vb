Public Class TipoReclamacao
End Class
