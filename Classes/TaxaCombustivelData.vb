''' <summary>
''' Wraps a single date value, with no other fields.
''' </summary>
Public Class TaxaCombustivelData
    Public Property Data As Date
End Class
