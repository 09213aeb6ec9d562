Namespace Logistica
    ''' <summary>
    ''' Template kinds; unnumbered members take 0 to 3 in declared order.
    ''' </summary>
    Public Enum TiposModelosLogistica
        EntradaCaixas
        EmailValidacaoPackingList
        ExportacaoStock
        CriacaoPedidoExpedicao
    End Enum
End Namespace
