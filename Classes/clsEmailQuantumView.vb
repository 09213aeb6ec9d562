Public Class clsEmailQuantumView
End Class
