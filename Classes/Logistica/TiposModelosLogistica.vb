Namespace Logistica
    Public Enum TiposModelosLogistica
        EntradaCaixas
    End Enum
End Namespace
