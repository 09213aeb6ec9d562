Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Calls DAL.Seguranca directly to check hashing by algorithm name and symmetric encryption with a
''' given key.
''' </summary>
Public Class SegurancaTests
    <Fact>
    Public Sub Hash_UsaOAlgoritmoPeloNome()
        ' The expected value is the dash-separated hex of SHA256 over the UTF-16 bytes of the
        ' text.
        Dim esperado As String = BitConverter.ToString(SHA256.HashData(Encoding.Unicode.GetBytes("segredo")))
        Assert.Equal(esperado, DAL.Seguranca.Hash("segredo", "SHA256"))
        ' The name picks the algorithm, so "SHA" gives a different digest.
        Assert.NotEqual(esperado, DAL.Seguranca.Hash("segredo", "SHA"))
    End Sub

    <Fact>
    Public Sub Encriptar_DesencriptarDevolveOTexto()
        Dim cifrado As String = DAL.Seguranca.Encriptar("chave-de-teste", "Olá, mundo")
        Assert.NotEqual("Olá, mundo", cifrado)
        Assert.Equal("Olá, mundo", DAL.Seguranca.Desencriptar("chave-de-teste", cifrado))
        ' A different key fails to decrypt with a CryptographicException, while the next, shorter
        ' key is rejected outright with an ArgumentException.
        Assert.Throws(Of CryptographicException)(Function() DAL.Seguranca.Desencriptar("outra-ch", cifrado))
        Assert.ThrowsAny(Of ArgumentException)(Function() DAL.Seguranca.Encriptar("curta", "Olá, mundo"))
        ' The one-argument overloads use a built-in key and still round-trip the text.
        Assert.Equal("smtp", DAL.Seguranca.Desencriptar(DAL.Seguranca.Encriptar("smtp")))
    End Sub
End Class
