Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Public NotInheritable Class Seguranca

    ''' <summary>
    ''' Hashes the UTF-16 little-endian bytes of Texto with the algorithm CryptoConfig finds for the
    ''' name in Tipo. The digest is returned as upper-case hex pairs joined by hyphens, so the bytes
    ''' 10 and 255 give "0A-FF". A name CryptoConfig does not know yields Nothing, and ComputeHash
    ''' then fails.
    ''' </summary>
    Public Shared Function Hash(Texto As String, Tipo As String) As String
        Dim data As Byte() = New UnicodeEncoding().GetBytes(Texto)
        Dim result As Byte() = CType(CryptoConfig.CreateFromName(Tipo), HashAlgorithm).ComputeHash(data)
        Dim sResult As String = BitConverter.ToString(result)
        Return sResult
    End Function


    ''' <summary>
    ''' Uses the key built into the class, so text from this overload must be read back with the
    ''' one-argument Desencriptar.
    ''' </summary>
    Public Shared Function Encriptar(Texto As String) As String
        Return Encriptar("PLACEHOLDER_KEY", Texto)
    End Function
    Public Shared Function Encriptar(chave As String, Texto As String) As String

        Dim saltBytes As Byte() = New Byte(-1) {}
        ' The IV is fixed, so the same text and key always give the same Base64 output, and
        ' Desencriptar must use the same bytes.
        Dim entropia As Byte() = New Byte(7) {&H1, &H2, &H3, &H4, &H5, &H6, &H7, &H8}
        Try
            ' Only the first 8 characters of chave are used, and their UTF-8 bytes must total
            ' exactly 8 for a DES key. A shorter key, or one with multi-byte characters, makes
            ' CreateEncryptor throw.
            saltBytes = Encoding.UTF8.GetBytes(Left(chave, 8))

            Dim sCryptProvider As New DESCryptoServiceProvider()
            Dim Bytes As Byte() = Encoding.UTF8.GetBytes(Texto)

            Dim ms As New MemoryStream()
            Dim cs As New CryptoStream(ms, sCryptProvider.CreateEncryptor(saltBytes, entropia), CryptoStreamMode.Write)
            cs.Write(Bytes, 0, Bytes.Length)
            cs.FlushFinalBlock()
            Return Convert.ToBase64String(ms.ToArray)
        Catch ex As Exception
            Throw
        End Try
    End Function
    Public Shared Function Desencriptar(Texto As String) As String
        Return Desencriptar("PLACEHOLDER_KEY", Texto)
    End Function
    Public Shared Function Desencriptar(chave As String, Texto As String) As String
        Dim saltBytes As Byte() = New Byte(-1) {}
        Dim entropia As Byte() = New Byte(7) {&H1, &H2, &H3, &H4, &H5, &H6, &H7, &H8}
        Dim bytes As Byte() = New Byte(Texto.Length) {}
        Try
            saltBytes = Encoding.UTF8.GetBytes(Left(chave, 8))

            Dim sCryptProvider As New DESCryptoServiceProvider()
            ' Texto must be Base64 produced by Encriptar with the same key; other input throws
            ' here or at FlushFinalBlock.
            bytes = Convert.FromBase64String(Texto)
            Dim ms As New MemoryStream()
            Dim cs As New CryptoStream(ms, sCryptProvider.CreateDecryptor(saltBytes, entropia), CryptoStreamMode.Write)
            cs.Write(bytes, 0, bytes.Length)
            cs.FlushFinalBlock()
            Return Encoding.UTF8.GetString(ms.ToArray)
        Catch ex As Exception
            Throw
        End Try
    End Function

End Class
