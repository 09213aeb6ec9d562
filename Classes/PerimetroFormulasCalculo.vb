Public Enum PerimetroFormulasCalculo
    Nenhuma = 0
End Enum
