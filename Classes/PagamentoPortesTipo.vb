''' <summary>
''' Explicit values 1 and 2; the default 0 matches neither member.
''' </summary>
Public Enum PagamentoPortesTipo
    Origem = 1
    RemetentePaga = 2
End Enum
