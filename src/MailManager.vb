Imports System.Net
Imports System.Net.Mail

''' <summary>
''' Sends the logger's messages and the information page's test message through the SMTP server
''' named in the e-mail settings.
''' </summary>
Friend Class MailManager

    ''' <summary>
    ''' Sends each message with its own client. Nothing entries, which CreateMultiEventEmail gives
    ''' for unusable settings, are skipped. A refused or failed send is dropped, so the stores that
    ''' come after the e-mail target still log. An asynchronous send disposes its message when done.
    ''' </summary>
    Friend Sub SendEmail(ByVal messages As List(Of MailMessage), ByVal sendAsync As Boolean)
        For Each msg As MailMessage In messages
            If msg Is Nothing Then Continue For
            Dim client As SmtpClient = CreateClient()
            Try
                If sendAsync Then
                    AddHandler client.SendCompleted, AddressOf SendCompleted
                    client.SendAsync(msg, msg)
                Else
                    client.Send(msg)
                    msg.Dispose()
                End If
            Catch ex As SmtpException
                ' Logging must go on without the e-mail.
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Sends one message at once. SmtpException is left to the caller.
    ''' </summary>
    Friend Shared Sub SendMessage(ByVal message As MailMessage)
        CreateClient().Send(message)
    End Sub

    Private Shared Function CreateClient() As SmtpClient
        Dim client As New SmtpClient(EmailSettings.SmtpServer, EmailSettings.SmtpPort)
        client.EnableSsl = EmailSettings.Ssl
        If EmailSettings.Username <> String.Empty Then
            client.Credentials = New NetworkCredential(EmailSettings.Username, EmailSettings.Password)
        End If
        Return client
    End Function

    Private Shared Sub SendCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
        DirectCast(e.UserState, MailMessage).Dispose()
    End Sub

End Class
