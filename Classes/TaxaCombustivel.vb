Public Class TaxaCombustivel
End Class
