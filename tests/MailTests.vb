Imports System.Net.Mail
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' The e-mail target through MailManager, against a real SMTP server on this machine.
''' </summary>
Public Class MailTests

    ''' <summary>
    ''' This is the e-mail target as it stands in the settings, switched off. Replacing its enabled
    ''' value turns it on while keeping async="false" and attachments.
    ''' </summary>
    Private Const EmailOff As String = "<Target type=""ToEmail"" enabled=""false"" async=""false"" attachment=""true"" />"

    <Fact>
    Public Sub EmailTargetSendsOneMessagePerEventAndPerBatch()
        Using server As New MailServer()
            ' The port pairs point the target at the local MailServer. The Bcc pair adds a second
            ' recipient, which shows in X-RcptTo but not in To.
            AspNetSite.Run(AddressOf InSiteSend, EmailOff, EmailOff.Replace("""false"" async", """true"" async"),
                           "<Port value=""25"" />", "<Port value=""" & server.Port & """ />",
                           "<EmailBcc />", "<EmailBcc><Recipient><Address>audit@localhost</Address><Name>Audit</Name></Recipient></EmailBcc>")
            ' Two messages are expected: one for the single LogEvent call and one for the whole
            ' flushed batch.
            Dim received() As String = server.Messages(2)
            Assert.Equal(2, received.Length)
            For Each message As String In received
                Assert.Contains("To: ""Webmaster"" <webmaster@localhost>", message)
                Assert.Contains("X-RcptTo: webmaster@localhost, audit@localhost", message)
                Assert.Contains("Subject: SpotAFault: new events", message)
                Assert.Contains("content-type: text/html", message)
                Assert.Contains("<p>Events logged by SpotAFault:</p>", message)
            Next
            ' The first message carries the single event, shown as type, code and detail code,
            ' with one attachment for it.
            Assert.Contains("Error 5.0: disk full [", received(0))
            Assert.Equal({"disk full"}, Attachments(received(0)))
            ' The batch message lists Warning 12 before Information 11, the newest first. Its
            ' attachments follow the same order.
            Assert.Contains("Warning 12.0: queued two [", received(1))
            Assert.Contains("Information 11.0: queued one [", received(1))
            Assert.Equal({"queued two", "queued one"}, Attachments(received(1)))
        End Using
    End Sub

    Public Shared Sub InSiteSend()
        EventLogger.LogEvent(EventLogger.ExtendedProviderDetails("disk full", 5, EventLogTypes.Error))
        Dim queue As New Queue(Of LogQueDetails)
        queue.Enqueue(EventLogger.ExtendedProviderDetails("queued one", 11, EventLogTypes.Information))
        queue.Enqueue(EventLogger.ExtendedProviderDetails("queued two", 12, EventLogTypes.Warning))
        EventLogger.LogFlushedEvents(queue)
    End Sub

    <Fact>
    Public Sub AsyncPlainTextMessageWithoutAttachment()
        Using server As New MailServer()
            ' This run enables the target with async="true", no attachments and the plain-text
            ' format.
            AspNetSite.Run(AddressOf InSiteSendOne, EmailOff, "<Target type=""ToEmail"" enabled=""true"" async=""true"" attachment=""false"" />",
                           "<Port value=""25"" />", "<Port value=""" & server.Port & """ />",
                           "<EmailFormat value=""Html"" />", "<EmailFormat value=""Plaintext"" />")
            ' Messages(1) keeps polling because an async send may land after the site run has
            ' returned.
            Dim message As String = Assert.Single(server.Messages(1))
            Assert.Contains("content-type: text/plain", message.ToLowerInvariant())
            Assert.Contains("Error 5.0: disk full [", message)
            Assert.Empty(Attachments(message))
        End Using
    End Sub

    Public Shared Sub InSiteSendOne()
        EventLogger.LogEvent(EventLogger.ExtendedProviderDetails("disk full", 5, EventLogTypes.Error))
    End Sub

    <Fact>
    Public Sub SettingsWithoutRecipientsSendNothingAndLaterStoresStillLog()
        Using server As New MailServer()
            ' Renaming every Recipient element to Dropped leaves the target no recipients, so no
            ' mail should arrive. InSiteStillLogs checks the event still reaches the memory store.
            AspNetSite.Run(AddressOf InSiteStillLogs, EmailOff, EmailOff.Replace("""false"" async", """true"" async"),
                           "<Port value=""25"" />", "<Port value=""" & server.Port & """ />",
                           "<Recipient>", "<Dropped>", "</Recipient>", "</Dropped>")
            Assert.Empty(server.Messages(0))
        End Using
    End Sub

    <Fact>
    Public Sub ServerDownLeavesLoggingGoingAndTellsTheTestMessage()
        ' FreePort gives a port nothing listens on, so any send to it fails.
        AspNetSite.Run(AddressOf InSiteServerDown, EmailOff, EmailOff.Replace("""false"" async", """true"" async"),
                       "<Port value=""25"" />", "<Port value=""" & MailServer.FreePort() & """ />")
    End Sub

    Public Shared Sub InSiteServerDown()
        InSiteStillLogs()
        ' Called directly, SendMessage lets the SmtpException out. LogEvent in InSiteStillLogs did
        ' not throw.
        Assert.Throws(Of SmtpException)(Sub() MailManager.SendMessage(New MailMessage("spotafault@localhost", "webmaster@localhost", "test", "test")))
    End Sub

    Public Shared Sub InSiteStillLogs()
        EventLogger.LogEvent(EventLogger.ExtendedProviderDetails("disk full", 5, EventLogTypes.Error))
        Dim logged = EventCollection.GetBasicInformationFromMemory(Date.UtcNow.AddMinutes(-1), Date.UtcNow, Nothing)
        ' Single also proves a failed or skipped e-mail adds no event of its own to the memory
        ' store.
        Assert.Equal("disk full", Assert.Single(logged).EventMessage)
    End Sub

    ''' <summary>
    ''' The event messages of a message's XML attachments.
    ''' </summary>
    Private Shared Function Attachments(ByVal message As String) As String()
        ' The pattern finds each attachment part named Event_ with a hex ID and .xml, and takes
        ' its base64 body up to the next MIME boundary. It decodes that body and pulls its
        ' EventMessage. A message with no attachments gives an empty array.
        Return Regex.Matches(message, "content-disposition: attachment; filename=Event_[-0-9a-f]+\.xml\s+([A-Za-z0-9+/=\s]+?)\s*--", RegexOptions.IgnoreCase) _
            .Cast(Of Match)() _
            .Select(Function(m) Regex.Match(Encoding.UTF8.GetString(Convert.FromBase64String(m.Groups(1).Value)), "<EventMessage>(.*?)</EventMessage>").Groups(1).Value) _
            .ToArray()
    End Function

End Class
