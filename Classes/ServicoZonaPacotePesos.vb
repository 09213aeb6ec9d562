Public Class ServicoZonaPacotePesos
    Public Property Tipo As Object
    Public Property TipoNome As Object
    Public Property Zona As Object
    Public Property ZonaNome As Object
    Public Property ServicoZona As Object
    Public Property Pacote As Object
    Public Property PacoteNome As Object
    Public Property ServicoPacote As Object
    Public Property PrecoAdicional As Object
    Public Property ValorMinimoVolume As Object
    Public Property Peso As Object
    Public Property Valor As Object
    Public Property Servico As Object
    Public Property ServicoNome As Object
End Class
