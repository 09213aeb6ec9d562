''' <summary>
''' Explicit values 1 and 2; the default 0 names no member.
''' </summary>
Public Enum TiposEntidade
    Prospeto = 1
    Cliente = 2
End Enum
