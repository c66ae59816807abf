Imports System.Net.Mail

''' <summary>
''' Read-only front over the cached Settings.EmailSettings object. Every property calls SettingsBag
''' again, so each read goes through RSManager.GetEmailSettings with the same cache key and keeps no
''' value of its own.
''' </summary>
Class EmailSettings

    ''' <summary>
    ''' The constructor is private because every member is Shared, so no instance is ever needed.
    ''' </summary>
    Private Sub New()
    End Sub

#Region " Properties "

    Friend Shared ReadOnly Property AttachmentName() As String
        Get
            Return SettingsBag.AttachmentName
        End Get
    End Property

    ''' <summary>
    ''' Returns the list held by the settings object itself; no new list is built here.
    ''' </summary>
    Friend Shared ReadOnly Property Bcc() As List(Of MailAddress)
        Get
            Return SettingsBag.EmailBcc
        End Get
    End Property

    Friend Shared ReadOnly Property EmailHeader() As String
        Get
            Return SettingsBag.EmailHeader
        End Get
    End Property

    Friend Shared ReadOnly Property EmailFooter() As String
        Get
            Return SettingsBag.EmailFooter
        End Get
    End Property

    ''' <summary>
    ''' Recipients come back as a list, and Bcc is kept separately from them.
    ''' </summary>
    Friend Shared ReadOnly Property EmailRecipientAddress() As List(Of MailAddress)
        Get
            Return SettingsBag.EmailRecipients
        End Get
    End Property

    Friend Shared ReadOnly Property EmailSenderAddress() As MailAddress
        Get
            Return SettingsBag.EmailSender
        End Get
    End Property

    Friend Shared ReadOnly Property EmailSubject() As String
        Get
            Return SettingsBag.EmailSubject
        End Get
    End Property

    Friend Shared ReadOnly Property EmailRepeaterContent() As String
        Get
            Return SettingsBag.EmailRepeaterContent
        End Get
    End Property

    ''' <summary>
    ''' Credentials, port, server address and SSL flag all come from the nested SmtpServer object of
    ''' the same settings bag.
    ''' </summary>
    Friend Shared ReadOnly Property Password() As String
        Get
            Return SettingsBag.SmtpServer.Password
        End Get
    End Property

    Friend Shared ReadOnly Property SmtpPort() As Integer
        Get
            Return SettingsBag.SmtpServer.Port
        End Get
    End Property

    Friend Shared ReadOnly Property SmtpServer() As String
        Get
            Return SettingsBag.SmtpServer.ServerAddress
        End Get
    End Property

    Friend Shared ReadOnly Property Ssl() As Boolean
        Get
            Return SettingsBag.SmtpServer.UseSsl
        End Get
    End Property

    ''' <summary>
    ''' True only when the configured format is exactly EmailFormats.Html; every other format value
    ''' yields False.
    ''' </summary>
    Friend Shared ReadOnly Property UseHtml() As Boolean
        Get
            If SettingsBag.EmailFormat = EmailFormats.Html Then Return True
            Return False
        End Get
    End Property

    Friend Shared ReadOnly Property Username() As String
        Get
            Return SettingsBag.SmtpServer.UserName
        End Get
    End Property


#End Region

#Region " Methods "

    ''' <summary>
    ''' Resolves the settings on each call. The key comes from the project resources, so every
    ''' property reads the same cache entry.
    ''' </summary>
    Private Shared Function SettingsBag() As Settings.EmailSettings
        Dim cacheKey As String = My.Resources.EmailSettingsCacheName
        Return RSManager.GetEmailSettings(cacheKey)
    End Function

#End Region

End Class
