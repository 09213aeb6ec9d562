''' <summary>
''' Batch result with CartasPorte, invalid scans and errors as lists.
''' </summary>
Public Class RegistoPicagens
    Public Property CartasPorte As List(Of CartaPorteRecolhida)
    Public Property Invalidas As List(Of PicagemInvalida)
    Public Property Erros As List(Of CartaPorteRecolhidaErros)
End Class
