Public Enum RecolhaTipos
    Pendentes
    Atribuidas
    Efetuadas
End Enum
