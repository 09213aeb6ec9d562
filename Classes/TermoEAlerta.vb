Public Class TermoEAlerta
End Class
