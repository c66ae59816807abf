Imports System.Net.Mail

Namespace Settings

    ''' <summary>
    ''' A snapshot of the e-mail settings, filled once by the constructor. The lists are stored
    ''' as given, with no copy made.
    ''' </summary>
    Friend Class EmailSettings

        ''' <summary>
        ''' No argument is checked, so Nothing, empty strings and empty lists are stored and later
        ''' returned unchanged. The parameters run in a different order from the properties, with
        ''' bcc second and recipients sixth, both of the same list type, so a call that swaps them
        ''' still compiles.
        ''' </summary>
        Friend Sub New(ByVal attachmentName As String, _
                       ByVal bcc As List(Of MailAddress), _
                       ByVal subject As String, _
                       ByVal header As String, _
                       ByVal footer As String, _
                       ByVal recipients As List(Of MailAddress), _
                       ByVal sender As MailAddress, _
                       ByVal server As SmtpServer, _
                       ByVal format As EmailFormats, _
                       ByVal repeaterContent As String)

            _AttachmentName = attachmentName
            ' The getter returns this same list, so a caller that adds or removes an address
            ' changes it for every other reader and for the code that built the snapshot. ReadOnly
            ' only stops the field from being given another list.
            _EmailBcc = bcc
            _EmailSubject = subject
            _EmailHeader = header
            _EmailFooter = footer
            ' This list is shared with the caller in the same way as EmailBcc. Nothing here
            ' requires at least one recipient.
            _EmailRecipients = recipients
            ' Only the two lists can change after construction. The strings and MailAddress values
            ' are immutable, and the format is an enum held by value.
            _EmailSender = sender
            ' The server object is held by reference too. SmtpServer exposes only getters, so its
            ' values cannot change through this snapshot.
            _SmtpServer = server
            _EmailFormat = format
            _EmailRepeaterContent = repeaterContent

        End Sub

        Private _AttachmentName As String
        Friend ReadOnly Property AttachmentName() As String
            Get
                Return _AttachmentName
            End Get
        End Property

        Private _EmailBcc As List(Of MailAddress)
        Friend ReadOnly Property EmailBcc() As List(Of MailAddress)
            Get
                Return _EmailBcc
            End Get
        End Property

        Private _EmailSubject As String
        Friend ReadOnly Property EmailSubject() As String
            Get
                Return _EmailSubject
            End Get
        End Property

        Private _EmailHeader As String
        Friend ReadOnly Property EmailHeader() As String
            Get
                Return _EmailHeader
            End Get
        End Property

        Private _EmailFooter As String
        Friend ReadOnly Property EmailFooter() As String
            Get
                Return _EmailFooter
            End Get
        End Property

        Private _EmailRecipients As List(Of MailAddress)
        Friend ReadOnly Property EmailRecipients() As List(Of MailAddress)
            Get
                Return _EmailRecipients
            End Get
        End Property

        Private _EmailSender As MailAddress
        Friend ReadOnly Property EmailSender() As MailAddress
            Get
                Return _EmailSender
            End Get
        End Property

        Private _SmtpServer As SmtpServer
        Friend ReadOnly Property SmtpServer() As SmtpServer
            Get
                Return _SmtpServer
            End Get
        End Property

        Private _EmailFormat As EmailFormats
        Friend ReadOnly Property EmailFormat() As EmailFormats
            Get
                Return _EmailFormat
            End Get
        End Property

        Private _EmailRepeaterContent As String
        Friend ReadOnly Property EmailRepeaterContent() As String
            Get
                Return _EmailRepeaterContent
            End Get
        End Property

    End Class

End Namespace
