''' <summary>
''' Values 0 to 2 equal the first three RecolhaEstados values.
''' </summary>
Public Enum RecolhaTipos
    Pendentes = 0
    Atribuidas = 1
    Efetuadas = 2
End Enum
