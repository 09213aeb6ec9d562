Public Enum RecolhaEstados
    Pendente
    Atribuida
    Efetuada
    Anulada
End Enum
