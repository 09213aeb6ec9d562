''' <summary>
''' Short-backed enum whose one declared member, Nenhuma, is zero.
''' </summary>
Public Enum PerimetroFormulasCalculo As Short
    Nenhuma = 0
End Enum
