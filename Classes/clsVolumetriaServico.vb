Public Class clsVolumetriaServico
End Class
