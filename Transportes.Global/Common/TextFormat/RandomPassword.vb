Imports System.Security.Cryptography

Namespace Common.TextFormat
    ''' <summary>
    ''' New random passwords for accounts that the system creates.
    ''' </summary>
    Public NotInheritable Class RandomPassword
        Private Const Caracteres As String = "abcdefghijkmnpqrstuvwxyzABCDEFGHJKLMNPQRSTUVWXYZ23456789"

        Public Shared Function Generate(Optional Tamanho As Integer = 8) As String
            Return RandomNumberGenerator.GetString(Caracteres, Tamanho)
        End Function
    End Class
End Namespace
