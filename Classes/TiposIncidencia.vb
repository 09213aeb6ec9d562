''' <summary>
''' Implicit values: Produto is 0 and Recolha is 1.
''' </summary>
Public Enum TiposIncidencia
    Produto
    Recolha
End Enum
