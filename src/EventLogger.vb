' Sends log events to the enabled targets: a SQL store, an XML log file, email, and an XML
' document held in the HTTP runtime cache. LogEvent handles one event and LogFlushedEvents handles
' a queued batch. Both look up each target in LogSettings.EventLogTargets, write to it, and then
' remove that target's cached event list so it is rebuilt. A failed SQL or file write does not
' throw: it appends a generated error event to the working list and writes that list to the memory
' store instead. The file and memory stores share one lock, store each event as base details plus
' compressed full XML, and trim to the target's item limit.
Imports System.Xml
Imports System.IO
Imports System.IO.Compression
Imports System
Imports System.Text
Imports System.Collections.Generic
Imports System.Web
Imports System.Net.Mail

Friend NotInheritable Class EventLogger
  ' Taken by the file and memory stores, which change one cached document in place.
  Private Shared ReadOnly _StoreLock As New Object()

  Private Sub New()
    'this class is for static methods only
  End Sub

  ''' <summary>
  ''' Deflate-compresses the UTF-8 text of a string. The bytes are read only after the writer is
  ''' closed, because closing it closes the deflate stream, which then writes its final block;
  ''' ToArray still works on the memory stream once it is closed.
  ''' </summary>
  Friend Shared Function CompressFromString(ByVal compress As String) As Byte()
    Dim data As Byte()

    Using buffer As New MemoryStream()
      Using deflate As New DeflateStream(buffer, CompressionMode.Compress)
        Using writer As New StreamWriter(deflate, Encoding.UTF8)
          writer.Write(compress)
          writer.Flush()
          writer.Close()
        End Using
        data = buffer.ToArray()
      End Using
    End Using

    Return data
  End Function

  ''' <summary>
  ''' Writes one event to each enabled target in the order SQL, file, email, memory. When the
  ''' license is not verified, the event is replaced by a warning with code 4010 built from the
  ''' reason text. The same list object is passed along, so an error event appended after a SQL
  ''' failure also reaches the file and memory stores later in this call.
  ''' </summary>
  Friend Shared Sub LogEvent(ByVal details As LogQueDetails)
    If License.Verified = False Then
      details = ExtendedProviderDetails(License.NotValidReason, 4010, EventLogTypes.Warning)
    End If

    Dim target As LogTarget
    Dim singleEventList As New List(Of LogQueDetails)
    singleEventList.Add(details)

    'MSSQL
    target = LogSettings.EventLogTargets.Find( _
      Function(p As LogTarget) p.Target = LogTargets.ToMSSQL)
    If target IsNot Nothing AndAlso target.IsEnabled Then
      Try
        LogToMSSQL(singleEventList)
        HttpRuntime.Cache.Remove(My.Resources.EventListCacheName & LogTargets.ToMSSQL.ToString)
      Catch e As NullReferenceException
        ' A SQL failure does not stop the other targets. An error event with code 3005 carrying
        ' the exception message is appended, and the list, now the original event plus the error,
        ' goes to the memory store with the SQL target's MemoryExpire.
        singleEventList.Add(ExtendedProviderDetails( _
          RSManager.GetTextResource("ViewerErrorsSQLConnectionString").Replace("{0}", e.Message), _
          3005, EventLogTypes.Error))
        LogToMemoryXml(singleEventList, target.MemoryExpire)
      Catch e As SqlClient.SqlException
        singleEventList.Add(ExtendedProviderDetails( _
          RSManager.GetTextResource("ViewerErrorsSQLClientErrors").Replace("{0}", e.Message), _
          3005, EventLogTypes.Error))
        LogToMemoryXml(singleEventList, target.MemoryExpire)
      End Try
    End If

    'if there are ever issues with saving the xml file do not output error or throw
    'if there is an issue with a log file just log it to the memory cache instead
    'XML File
    target = LogSettings.EventLogTargets.Find( _
      Function(p As LogTarget) p.Target = LogTargets.ToFile)
    If target IsNot Nothing AndAlso target.IsEnabled Then
      Try
        LogToXml(singleEventList)
        HttpRuntime.Cache.Remove(My.Resources.EventListCacheName & LogTargets.ToFile.ToString)
      Catch e As UnauthorizedAccessException
        ' Access denial is recorded as FailureAudit and malformed XML as Error, both with code
        ' 3005. Either way the list goes to the memory store with the file target's MemoryExpire.
        singleEventList.Add(ExtendedProviderDetails( _
          RSManager.GetTextResource("ViewerErrorsXmlFile").Replace("{0}", e.Message), _
          3005, EventLogTypes.FailureAudit))
        LogToMemoryXml(singleEventList, target.MemoryExpire)
      Catch e As XmlException
        singleEventList.Add(ExtendedProviderDetails( _
          RSManager.GetTextResource("ViewerErrorsXml").Replace("{0}", e.Message), _
          3005, EventLogTypes.Error))
        LogToMemoryXml(singleEventList, target.MemoryExpire)
      End Try
    End If

    'Email
    target = LogSettings.EventLogTargets.Find( _
      Function(p As LogTarget) p.Target = LogTargets.ToEmail)
    If target IsNot Nothing AndAlso target.IsEnabled Then
      ' Email gets a fresh list holding only the event, so error events appended above are not
      ' mailed. CreateMultiEventEmail can return Nothing, and that value is added to the send list
      ' as it is.
      Dim singleMessageList As New List(Of LogQueDetails)
      singleMessageList.Add(details)
      Dim singleMessage As MailMessage = CreateMultiEventEmail(singleMessageList, LogSettings.SendAttachment)
      Dim msgList As New List(Of MailMessage)()
      msgList.Add(singleMessage)
      Dim mail As New MailManager()
      mail.SendEmail(msgList, LogSettings.SendAsync)
    End If

    'memory cache
    target = LogSettings.EventLogTargets.Find( _
      Function(p As LogTarget) p.Target = LogTargets.ToMemory)
    If target IsNot Nothing AndAlso target.IsEnabled Then
      ' Writes the working list, including any error events appended above.
      LogToMemoryXml(singleEventList, target.MemoryExpire)
      HttpRuntime.Cache.Remove(My.Resources.EventListCacheName & LogTargets.ToMemory.ToString)
    End If
  End Sub

  ''' <summary>
  ''' Builds one message for a list of events. It returns Nothing when the sender address is empty
  ''' or lacks "@", when the recipient list is empty, or when no recipient passes that same check.
  ''' Recipient and BCC entries that fail the check are skipped silently. The body is the header,
  ''' then one repeater block per event filled by FormattedText, then the footer; the header, footer
  ''' and subject get the application name in place of {0}.
  ''' </summary>
  Friend Shared Function CreateMultiEventEmail( _
      ByVal events As List(Of LogQueDetails), ByVal sendAttachment As Boolean) As MailMessage

    'create from address
    Dim fromAddress As MailAddress = EmailSettings.EmailSenderAddress
    'validate things or length just to make sure emails will not have a formatting issue
    If fromAddress.Address.Length = 0 OrElse _
        fromAddress.Address.IndexOf("@", StringComparison.OrdinalIgnoreCase) = -1 Then
      Return Nothing
    End If

    'create and validate to address
    Dim toAddresses As List(Of MailAddress) = EmailSettings.EmailRecipientAddress
    If toAddresses.Count = 0 Then
      Return Nothing
    End If

    Dim msg As New MailMessage()
    msg.Sender = fromAddress
    msg.From = fromAddress

    For Each email As MailAddress In toAddresses
      If email.Address.Length <> 0 AndAlso _
         email.Address.IndexOf("@", StringComparison.OrdinalIgnoreCase) <> -1 Then
        msg.To.Add(email)
      End If
    Next
    If msg.To.Count = 0 Then Return Nothing

    'create and validate BCC address
    For Each email As MailAddress In EmailSettings.Bcc
      If email.Address.Length <> 0 AndAlso _
         email.Address.IndexOf("@", StringComparison.OrdinalIgnoreCase) <> -1 Then
        msg.Bcc.Add(email)
      End If
    Next

    'set message settings for html and subject and the body start
    msg.IsBodyHtml = EmailSettings.UseHtml
    msg.Subject = EmailSettings.EmailSubject.Replace( _
      "{0}", LogSettings.ApplicationName)

    Dim body As New StringBuilder()
    Dim formattedText As String = EmailSettings.EmailHeader.Replace("{0}", LogSettings.ApplicationName)
    body.AppendLine(formattedText)
    For Each evt As LogQueDetails In events
      body.AppendLine(EventLogger.FormattedText( _
        EmailSettings.EmailRepeaterContent, evt.BasicDetails))
      ' Each event adds its own attachment, named from the AttachmentName template plus the
      ' resource file extension and holding the event's full XML uncompressed. With three events
      ' and attachments on, the message carries three files.
      If sendAttachment Then
        Dim fn As String = EventLogger.FormattedText(EmailSettings.AttachmentName, evt.BasicDetails) _
          & My.Resources.AttachmentFileType
        Dim contents As String = evt.XmlDetails.OuterXml
        msg.Attachments.Add(System.Net.Mail.Attachment.CreateAttachmentFromString( _
          contents, fn, Encoding.UTF8, "application/xml"))
      End If
    Next

    formattedText = EmailSettings.EmailFooter.Replace("{0}", LogSettings.ApplicationName)
    body.AppendLine(formattedText)
    msg.Body = body.ToString()
    Return msg
  End Function

  ''' <summary>
  ''' Flushes a batch with no dropped-event count.
  ''' </summary>
  Friend Shared Sub LogFlushedEvents(ByVal events As Queue(Of LogQueDetails))
    LogFlushedEvents(events, 0)
  End Sub

  ''' <summary>
  ''' Drains the queue into a list and writes it to each enabled target in the order SQL, email,
  ''' file, memory, which differs from LogEvent. It returns at once only when the queue is empty and
  ''' nothing was discarded. Without a verified license, the queued events are cleared and replaced
  ''' by one warning event.
  ''' </summary>
  Friend Shared Sub LogFlushedEvents(ByVal events As Queue(Of LogQueDetails), ByVal discardedEvents As Integer)
    Dim evtCount As Integer = events.Count
    If evtCount = 0 AndAlso discardedEvents = 0 Then Exit Sub

    If License.Verified = False Then
      Dim warningDetails As LogQueDetails = ExtendedProviderDetails( _
        License.NotValidReason, 4010, EventLogTypes.Warning)
      events.Clear()
      events.Enqueue(warningDetails)
    End If

    'dump the events into a list object
    Dim eventList As New List(Of LogQueDetails)
    ' Dequeued events are inserted at the front, so the list is in reverse dequeue order: a queue
    ' A, B, C becomes C, B, A. Nothing entries are dropped.
    While evtCount > 0
      Dim evt As LogQueDetails = events.Dequeue()
      If evt IsNot Nothing Then eventList.Insert(0, evt)
      evtCount = events.Count
    End While

    'insert a message of a dropped event warning if needed
    If discardedEvents <> 0 Then
      ' The dropped-events warning, code 6001, goes to the front of the list with the count in
      ' place of {0}. Because the stores prepend in list order, it ends up after the batch's other
      ' events there.
      eventList.Insert(0, ExtendedProviderDetails( _
         My.Resources.BufferDroppedEvents.Replace("{0}", CStr(discardedEvents)), _
         6001, EventLogTypes.Warning))
    End If

    If eventList.Count <> 0 Then
      Dim target As LogTarget

      'MSSQL
      target = LogSettings.EventLogTargets.Find( _
      Function(p As LogTarget) p.Target = LogTargets.ToMSSQL)
      If target IsNot Nothing AndAlso target.IsEnabled Then
        Try
          LogToMSSQL(eventList)
          HttpRuntime.Cache.Remove(My.Resources.EventListCacheName & LogTargets.ToMSSQL.ToString)
        Catch e As NullReferenceException
          eventList.Add(ExtendedProviderDetails( _
            RSManager.GetTextResource("ViewerErrorsSQLConnectionString").Replace("{0}", e.Message), _
            3005, EventLogTypes.Error))
          LogToMemoryXml(eventList, target.MemoryExpire)
        Catch e As SqlClient.SqlException
          eventList.Add(ExtendedProviderDetails( _
            RSManager.GetTextResource("ViewerErrorsSQLClientErrors").Replace("{0}", e.Message), _
            3005, EventLogTypes.Error))
          LogToMemoryXml(eventList, target.MemoryExpire)
        End Try
      End If

      'Email
      target = LogSettings.EventLogTargets.Find( _
      Function(p As LogTarget) p.Target = LogTargets.ToEmail)
      If target IsNot Nothing AndAlso target.IsEnabled Then
        ' Here email runs after SQL on the same list, so an error event appended by a SQL failure
        ' above is included in the message.
        Dim evtMessage As MailMessage = CreateMultiEventEmail(eventList, LogSettings.SendAttachment)
        Dim msgList As New List(Of MailMessage)()
        msgList.Add(evtMessage)
        Dim mail As New MailManager()
        mail.SendEmail(msgList, LogSettings.SendAsync)
      End If

      'if there are ever issues with saving the xml file do not output error or throw
      'if there is an issue with a log file just log it to the memory cache instead
      'XML File
      target = LogSettings.EventLogTargets.Find( _
      Function(p As LogTarget) p.Target = LogTargets.ToFile)
      If target IsNot Nothing AndAlso target.IsEnabled Then
        Try
          LogToXml(eventList)
          HttpRuntime.Cache.Remove(My.Resources.EventListCacheName & LogTargets.ToFile.ToString)
        Catch e As UnauthorizedAccessException
          eventList.Add(ExtendedProviderDetails( _
            RSManager.GetTextResource("ViewerErrorsXmlFile").Replace("{0}", e.Message), _
            3005, EventLogTypes.FailureAudit))
          LogToMemoryXml(eventList, target.MemoryExpire)
        Catch e As XmlException
          eventList.Add(ExtendedProviderDetails( _
            RSManager.GetTextResource("ViewerErrorsXml").Replace("{0}", e.Message), _
            3005, EventLogTypes.Error))
          LogToMemoryXml(eventList, target.MemoryExpire)
        End Try
      End If

      'memory cache
      target = LogSettings.EventLogTargets.Find( _
      Function(p As LogTarget) p.Target = LogTargets.ToMemory)
      If target IsNot Nothing AndAlso target.IsEnabled Then
        LogToMemoryXml(eventList, target.MemoryExpire)
        HttpRuntime.Cache.Remove(My.Resources.EventListCacheName & LogTargets.ToMemory.ToString)
      End If
    End If
  End Sub

#Region "Private Methods"
  ''' <summary>
  ''' Fills placeholders {0} to {7} in a template from one event. The replacements run in sequence,
  ''' so a placeholder that appears inside an inserted value, such as the message, is also replaced
  ''' by the later steps.
  ''' </summary>
  Private Shared Function FormattedText(ByVal txt As String, ByVal currentEvent As BasicEventInformation) As String
    txt = txt.Replace("{0}", currentEvent.ApplicationName)
    txt = txt.Replace("{1}", currentEvent.EventMessage)
    txt = txt.Replace("{2}", currentEvent.EventID.ToString)
    txt = txt.Replace("{3}", currentEvent.EventType.ToString)
    txt = txt.Replace("{4}", currentEvent.EventCode.ToString(LogSettings.DefaultCulture))
    txt = txt.Replace("{5}", currentEvent.EventDetailCode.ToString(LogSettings.DefaultCulture))
    ' With the offset enabled, the UTC event time is shifted by the configured minutes; otherwise
    ' it is converted to the server's local time. Both cases use the long date and time pattern of
    ' the default culture.
    If LogSettings.OffsetTimeIsEnabled Then
      txt = txt.Replace("{6}", currentEvent.EventTime.AddMinutes(LogSettings.OffsetMinutes.TotalMinutes) _
                               .ToString("F", LogSettings.DefaultCulture))
    Else
      txt = txt.Replace("{6}", currentEvent.EventTime.ToLocalTime().ToString("F", LogSettings.DefaultCulture))
    End If
    ' {7} describes the configured offset even when the offset is disabled. For example, 90
    ' minutes gives TotalHours 1.5, so the positive text is used with 1.5, formatted in the
    ' default culture, in place of {0}; -300 minutes gives -5 and the negative text.
    Select Case LogSettings.OffsetMinutes.TotalHours
      Case Is > 0
        txt = txt.Replace("{7}", RSManager.GetTextResource("ViewerUTCPositiveText") _
               .Replace("{0}", LogSettings.OffsetMinutes.TotalHours.ToString(LogSettings.DefaultCulture)))
      Case 0
        txt = txt.Replace("{7}", RSManager.GetTextResource("ViewerUTCText"))
      Case Else
        txt = txt.Replace("{7}", RSManager.GetTextResource("ViewerUTCNegativeText") _
               .Replace("{0}", LogSettings.OffsetMinutes.TotalHours.ToString(LogSettings.DefaultCulture)))
    End Select
    Return txt
  End Function

  ''' <summary>
  ''' Each event's root inner XML, without the root tag, is compressed and inserted with its basic
  ''' details. An exception ends the loop and leaves the earlier events inserted; the caller then
  ''' writes the whole list to memory.
  ''' </summary>
  Private Shared Sub LogToMSSQL(ByVal details As List(Of LogQueDetails))
    For Each currentEvent As LogQueDetails In details
      Dim xmlData As Byte() = CompressFromString(currentEvent.XmlDetails.DocumentElement.InnerXml)
      DataManager.InsertEventToLog(currentEvent.BasicDetails, xmlData)
    Next
  End Sub

  Private Shared Sub LogToXml(ByVal details As List(Of LogQueDetails))
    ' The lock stops concurrent calls from loading and saving the file over each other, and it
    ' also serializes these writes with the memory store.
    SyncLock _StoreLock
      Dim path As String = Helper.PathInfo(PathInfoTypes.LogFile)
      Dim xmlDocument As XmlDocument = XmlUtilities.GetXmlFromFile(path)
      ' When no document is returned, nothing is written or saved and no error is raised.
      If xmlDocument Is Nothing Then Exit Sub

      'limit errors to the last X items
      Dim logRoot As XmlElement = xmlDocument.DocumentElement
      For Each evt As LogQueDetails In details
        ' Each stored node is named after the event's root element. It holds BaseEventDetails,
        ' filled in place by BasicEventXml, and CompleteEventDetails, the base64 text of the
        ' compressed root inner XML.
        Dim newNode As XmlElement = xmlDocument.CreateElement(evt.XmlDetails.DocumentElement.Name)
        Dim baseDetailsNode As XmlElement = xmlDocument.CreateElement("BaseEventDetails")
        baseDetailsNode.InnerXml = BasicEventXml(baseDetailsNode, evt.BasicDetails).InnerXml
        newNode.AppendChild(baseDetailsNode)
        Dim completeEventNode As XmlElement = xmlDocument.CreateElement("CompleteEventDetails")
        Dim compressedXml As Byte() = CompressFromString(evt.XmlDetails.DocumentElement.InnerXml)
        completeEventNode.InnerXml = Convert.ToBase64String(compressedXml)
        newNode.AppendChild(completeEventNode)
        ' Prepending in list order reverses the batch again: the flushed list C, B, A is stored as
        ' A, B, C ahead of older entries, matching dequeue order.
        logRoot.PrependChild(newNode)
      Next

      'trim the totals down so they do not go over the needed amount
      Dim maxItems As Integer = 500
      Dim target As LogTarget = LogSettings.EventLogTargets.Find( _
        Function(p As LogTarget) p.Target = LogTargets.ToFile)
      ' The limit of 500 applies only when no file target is configured. Trimming removes from the
      ' end, where the oldest batches sit, and a limit of 0 empties the log.
      If target IsNot Nothing Then maxItems = target.MaxItems
      Dim totalNodes As Integer = logRoot.ChildNodes.Count
      While totalNodes > maxItems
        logRoot.RemoveChild(logRoot.LastChild)
        totalNodes = logRoot.ChildNodes.Count
      End While

      XmlUtilities.SaveXml(path, xmlDocument)
    End SyncLock
  End Sub

  ''' <summary>
  ''' Keeps events in one XML document in the HTTP runtime cache, shared by all callers, and creates
  ''' an EventLog document when none is cached. Node building and trimming follow LogToXml, with a
  ''' default limit of 50.
  ''' </summary>
  Friend Shared Sub LogToMemoryXml(ByVal details As List(Of LogQueDetails), ByVal expiry As Integer)
    SyncLock _StoreLock
      Dim key As String = My.Resources.EventXmlMemoryCacheName
      Dim xmlDocument As XmlDocument = Nothing
      If HttpRuntime.Cache(key) IsNot Nothing Then
        Try : xmlDocument = DirectCast(HttpRuntime.Cache(key), XmlDocument)
        Catch e As XmlException
          xmlDocument = XmlUtilities.CreateXmlDocument(True, "EventLog")
        End Try
      Else
        xmlDocument = XmlUtilities.CreateXmlDocument(True, "EventLog")
      End If

      'limit errors to the last X items
      Dim logRoot As XmlElement = xmlDocument.DocumentElement
      For Each evt As LogQueDetails In details
        Dim newNode As XmlElement = xmlDocument.CreateElement(evt.XmlDetails.DocumentElement.Name)
        Dim baseDetailsNode As XmlElement = xmlDocument.CreateElement("BaseEventDetails")
        baseDetailsNode.InnerXml = BasicEventXml(baseDetailsNode, evt.BasicDetails).InnerXml
        newNode.AppendChild(baseDetailsNode)
        Dim completeEventNode As XmlElement = xmlDocument.CreateElement("CompleteEventDetails")
        Dim compressedXml As Byte() = CompressFromString(evt.XmlDetails.DocumentElement.InnerXml)
        completeEventNode.InnerXml = Convert.ToBase64String(compressedXml)
        newNode.AppendChild(completeEventNode)
        logRoot.PrependChild(newNode)
      Next

      'trim the totals down so they do not go over the needed amount
      Dim maxItems As Integer = 50
      Dim target As LogTarget = LogSettings.EventLogTargets.Find( _
        Function(p As LogTarget) p.Target = LogTargets.ToMemory)
      If target IsNot Nothing Then maxItems = target.MaxItems
      Dim totalNodes As Integer = logRoot.ChildNodes.Count
      While totalNodes > maxItems
        logRoot.RemoveChild(logRoot.LastChild)
        totalNodes = logRoot.ChildNodes.Count
      End While

      ' Re-inserting after each write resets the expiry. A value of -1 uses Date.MaxValue, so the
      ' entry never expires by time; any other value counts seconds from now, so 300 drops the
      ' document five minutes after the last write unless the cache evicts it sooner.
      ' TimeSpan.Zero turns off sliding expiration.
      If xmlDocument IsNot Nothing Then
        Select Case expiry
          Case Is = -1
            HttpRuntime.Cache.Insert(key, xmlDocument, Nothing, Date.MaxValue, TimeSpan.Zero)
          Case Else
            HttpRuntime.Cache.Insert(key, xmlDocument, Nothing, Now.AddSeconds(expiry), TimeSpan.Zero)
        End Select
      End If
    End SyncLock
  End Sub

  ''' <summary>
  ''' Builds an event raised by the logger itself, with a new GUID, the current UTC time, detail
  ''' code 0 and the configured application name. Its XML is an EventInformation root with one
  ''' BaseEventDetails child, so the stores name its node EventInformation.
  ''' </summary>
  Friend Shared Function ExtendedProviderDetails(ByVal message As String, ByVal eventCode As Integer, ByVal eventType As EventLogTypes) As LogQueDetails
    Dim basicDetails As New BasicEventInformation()
    With basicDetails
      .ApplicationName = LogSettings.ApplicationName
      .EventCode = eventCode
      .EventDetailCode = 0
      .EventID = Guid.NewGuid()
      .EventMessage = message
      .EventTime = DateTime.UtcNow
      .EventType = eventType
    End With

    Dim xmlDoc As XmlDocument = XmlUtilities.CreateXmlDocument(True, "EventInformation")
    Dim xmlBasicDetails As XmlElement = xmlDoc.CreateElement("BaseEventDetails")
    xmlDoc.DocumentElement.AppendChild(BasicEventXml(xmlBasicDetails, basicDetails))

    Return New LogQueDetails(basicDetails, xmlDoc)
  End Function

  ''' <summary>
  ''' Appends seven child elements in a fixed order to the given element and returns that same
  ''' element. The children are created through the element's OwnerDocument, so the element must
  ''' belong to a document. The time is written in XML UTC form.
  ''' </summary>
  Friend Shared Function BasicEventXml(ByVal xml As XmlElement, ByVal basicDetails As BasicEventInformation) As XmlElement
    Dim appName As XmlElement = xml.OwnerDocument.CreateElement("ApplicationName")
    appName.InnerText = basicDetails.ApplicationName
    xml.AppendChild(appName)

    Dim eventCode As XmlElement = xml.OwnerDocument.CreateElement("EventCode")
    eventCode.InnerText = CStr(basicDetails.EventCode)
    xml.AppendChild(eventCode)

    Dim eventDetailCode As XmlElement = xml.OwnerDocument.CreateElement("EventDetailCode")
    eventDetailCode.InnerText = CStr(basicDetails.EventDetailCode)
    xml.AppendChild(eventDetailCode)

    Dim eventID As XmlElement = xml.OwnerDocument.CreateElement("EventID")
    eventID.InnerText = basicDetails.EventID.ToString()
    xml.AppendChild(eventID)

    Dim eventMessage As XmlElement = xml.OwnerDocument.CreateElement("EventMessage")
    eventMessage.InnerText = basicDetails.EventMessage
    xml.AppendChild(eventMessage)

    Dim eventTime As XmlElement = xml.OwnerDocument.CreateElement("EventTimeUtc")
    eventTime.InnerText = XmlConvert.ToString( _
      basicDetails.EventTime, XmlDateTimeSerializationMode.Utc)
    xml.AppendChild(eventTime)

    Dim eventType As XmlElement = xml.OwnerDocument.CreateElement("EventType")
    eventType.InnerText = basicDetails.EventType.ToString()
    xml.AppendChild(eventType)

    Return xml
  End Function

#End Region
End Class
