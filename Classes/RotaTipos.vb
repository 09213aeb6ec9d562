''' <summary>
''' Explicit values 1 and 2; the default 0 names no member.
''' </summary>
Public Enum RotaTipos
    Entrega = 1
    Recolha = 2
End Enum
