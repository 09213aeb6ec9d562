Public Enum PagamentoPortesTipo
    Origem
    RemetentePaga
End Enum
