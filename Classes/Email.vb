''' <summary>
''' Recipient, subject and body strings for one outgoing email.
''' </summary>
Public Class Email
    Public Property Para As String
    Public Property Assunto As String
    Public Property Mensagem As String
End Class
