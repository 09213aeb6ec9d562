''' <summary>
''' States valued 0 to 3; Pendente is the default zero value.
''' </summary>
Public Enum RecolhaEstados
    Pendente = 0
    Atribuida = 1
    Efetuada = 2
    Anulada = 3
End Enum
