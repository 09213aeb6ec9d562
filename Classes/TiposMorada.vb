Public Class TiposMorada
End Class
