''' <summary>
''' Summary of a string CartaPorte: date, Decimal total kilograms and a Short package count, which
''' caps at 32767.
''' </summary>
Public Class CartaPortePorVerificar
    Public Property CartaPorte As String
    Public Property Data As Date
    Public Property TotalKgs As Decimal
    Public Property TotalPacotes As Short
End Class
