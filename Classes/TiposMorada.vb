''' <summary>
''' Declares only Nenhuma, which equals the default value 0.
''' </summary>
Public Enum TiposMorada
    Nenhuma = 0
End Enum
