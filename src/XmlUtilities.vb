Imports System
Imports System.Collections
Imports System.Collections.Specialized
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Web
Imports System.Web.Caching
Imports System.Web.Management
Imports System.Web.Security
Imports System.Xml

''' <summary>
''' Builds and reads the XML event log. Every builder appends one section under the document's root
''' element, so the document must already have a root (see CreateXmlDocument).
''' </summary>
Friend NotInheritable Class XmlUtilities
    ''' <summary>
    ''' The retry loops run from 0 to this value inclusive, so a locked file gets 11 attempts. With
    ''' SleepTime at 30 ms, up to 330 ms are spent sleeping before giving up.
    ''' </summary>
    Private Const OpenFileIterations As Integer = 10
    Private Const SleepTime As Integer = 30

    ''' <summary>
    ''' Only shared members exist, and the private constructor stops instances being made.
    ''' </summary>
    Private Sub New()
        'static class - no constructor
    End Sub

#Region "XmlUtilities - Xml Element creation methods"

    Friend Shared Function ApplicationDetailsXml( _
        ByVal xml As XmlDocument, _
        ByVal currentApplicationInformation As WebApplicationInformation _
        ) As XmlElement

        Dim xe As XmlElement = SetElementValue(xml.DocumentElement, "ApplicationDetails", "")
        SetElementValue(xe, "ApplicationDomain", currentApplicationInformation.ApplicationDomain)
        SetElementValue(xe, "ApplicationPath", currentApplicationInformation.ApplicationPath)
        SetElementValue(xe, "ApplicationVirtualPath", currentApplicationInformation.ApplicationVirtualPath)
        SetElementValue(xe, "MachineName", currentApplicationInformation.MachineName)
        SetElementValue(xe, "OSVersion", Environment.OSVersion.VersionString)
        SetElementValue(xe, "RuntimeVersion", Environment.Version.ToString)
        SetElementValue(xe, "TrustLevel", currentApplicationInformation.TrustLevel)
        Return xe
    End Function

    ''' <summary>
    ''' Numbers are written with LogSettings.DefaultCulture. BasicEventInfoFromXml reads them back
    ''' with the invariant culture, so the two must stay compatible.
    ''' </summary>
    Friend Shared Function BaseEventDetailsXml( _
        ByVal xml As XmlDocument, _
        ByVal currentEvent As WebBaseEvent, _
        ByVal appName As String, _
        ByVal nameToAuthenticate As String, _
        ByVal logType As EventLogTypes, _
        ByVal msg As String _
        ) As XmlElement

        Dim xe As XmlElement = SetElementValue(xml.DocumentElement, "BaseEventDetails", "")
        SetElementValue(xe, "ApplicationName", appName)
        SetElementValue(xe, "EventCode", currentEvent.EventCode.ToString(LogSettings.DefaultCulture))
        SetElementValue(xe, "EventDetailCode", currentEvent.EventDetailCode.ToString(LogSettings.DefaultCulture))
        SetElementValue(xe, "EventID", currentEvent.EventID.ToString())
        SetElementValue(xe, "EventOccurrence", currentEvent.EventOccurrence.ToString(LogSettings.DefaultCulture))
        SetElementValue(xe, "EventSequence", currentEvent.EventSequence.ToString(LogSettings.DefaultCulture))

        ' The element is written empty rather than left out, so EventSource is always present.
        If currentEvent.EventSource IsNot Nothing Then
            SetElementValue(xe, "EventSource", currentEvent.EventSource.ToString())
        Else
            SetElementValue(xe, "EventSource", "")
        End If

        ' EventTime keeps the local offset for display. BasicEventInfoFromXml reads only
        ' EventTimeUtc, so both must be written.
        SetElementValue(xe, "EventTime", XmlConvert.ToString(currentEvent.EventTime, XmlDateTimeSerializationMode.Local))
        SetElementValue(xe, "EventTimeUtc", XmlConvert.ToString(currentEvent.EventTimeUtc, XmlDateTimeSerializationMode.Utc))
        SetElementValue(xe, "EventType", logType.ToString())

        ' The element is left out entirely when there is no name.
        If Not (nameToAuthenticate = String.Empty) Then
            SetElementValue(xe, "NameToAuthenticate", nameToAuthenticate)
        End If

        SetElementValue(xe, "EventMessage", msg)

        'if Custom event, add extended properties
        If IsCustomEvent(currentEvent) Then
            ' The TypeOf check above stops DirectCast from throwing InvalidCastException. The keys
            ' pass through XmlConvert.EncodeName, so any string can become an element name.
            Dim customEventArguments As NameValueCollection = DirectCast(currentEvent, CustomEvent).ExtendedData
            If customEventArguments IsNot Nothing Then
                Dim xe_CustomArguments As XmlElement = SetElementValue(xe, "ExtendedEventData", String.Empty)
                For Each key As String In customEventArguments.Keys
                    SetElementValue(xe_CustomArguments, key, customEventArguments(key))
                Next
            End If
        End If

        Return xe
    End Function

    Private Shared Function IsCustomEvent(ByVal [ref] As WebBaseEvent) As Boolean
        Return TypeOf [ref] Is CustomEvent
    End Function

    ''' <summary>
    ''' The declaration is appended before the root so it stays the first node. An empty rootName
    ''' gives a document with no DocumentElement, which the builders in this class cannot append to.
    ''' </summary>
    Friend Shared Function CreateXmlDocument(ByVal declaration As Boolean, ByVal rootName As String) As XmlDocument
        'Creating empty xml document
        Dim xml As New XmlDocument
        If declaration Then
            Dim xmlDec As XmlDeclaration
            xmlDec = xml.CreateXmlDeclaration("1.0", "utf-8", Nothing)
            xml.AppendChild(xmlDec)
        End If

        'create root node
        If rootName.Length Then
            ' A Nothing parent appends straight to the document. XmlDocument accepts only one root
            ' element, so this may run once per document.
            SetElementValue(xml, Nothing, rootName, "")
        End If
        Return xml
    End Function

    Friend Shared Function ExceptionDetailsXml(ByVal xml As XmlDocument, ByVal currentException As Exception) As XmlElement
        Dim xe As XmlElement
        xe = SetElementValue(xml.DocumentElement, "ExceptionDetails", "")
        SetExceptionInnerXml(xml, xe, currentException, 0)
        Return xe
    End Function

    ''' <summary>
    ''' Values of length zero are left out. Each kept pair becomes a FormItem with Key and Value
    ''' children.
    ''' </summary>
    Friend Shared Function FormDetailsXml(ByVal xml As XmlDocument, ByVal form As NameValueCollection) As XmlElement
        Dim control As XmlElement
        control = SetElementValue(xml.DocumentElement, "Form", "")
        Array.Sort(form.AllKeys)

        Dim item As String
        Dim element As XmlElement
        For Each key As String In form.AllKeys
            item = form(key)
            If item.Length Then 'Does not show empty variables
                element = SetElementValue(control, "FormItem", "")
                SetElementValue(element, "Key", key)
                SetElementValue(element, "Value", item)
            End If
        Next
        Return control
    End Function

    Friend Shared Function HeaderDetailsXml(ByVal xml As XmlDocument, ByVal headers As NameValueCollection) As XmlElement
        Dim control As XmlElement
        control = SetElementValue(xml.DocumentElement, "Headers", "")
        Array.Sort(headers.AllKeys)

        Dim item As String
        Dim element As XmlElement
        For Each key As String In headers.AllKeys
            item = headers(key)
            If item.Length Then 'Does not show empty variables
                element = SetElementValue(control, "HeaderItem", "")
                SetElementValue(element, "Key", key)
                SetElementValue(element, "Value", item)
            End If
        Next
        Return control
    End Function

    Friend Shared Function ProcessInformationXml( _
        ByVal xml As XmlDocument, _
        ByVal currentProcessInformation As WebProcessInformation _
        ) As XmlElement

        Dim xe As XmlElement = SetElementValue(xml.DocumentElement, "ProcessDetails", "")
        SetElementValue(xe, "AccountName", currentProcessInformation.AccountName)
        SetElementValue(xe, "ProcessID", currentProcessInformation.ProcessID.ToString(LogSettings.DefaultCulture))
        SetElementValue(xe, "ProcessName", currentProcessInformation.ProcessName)
        Return xe
    End Function

    Friend Shared Function ProcessStatisticsXml( _
        ByVal xml As XmlDocument, _
        ByVal currentStats As WebProcessStatistics _
        ) As XmlElement

        Dim xe As XmlElement = SetElementValue(xml.DocumentElement, "ProcessStatistics", "")
        SetElementValue(xe, "AppDomainCount", currentStats.AppDomainCount.ToString(LogSettings.DefaultCulture))
        SetElementValue(xe, "ManagedHeapSize", currentStats.ManagedHeapSize.ToString(LogSettings.DefaultCulture))
        SetElementValue(xe, "PeakWorkingSet", currentStats.PeakWorkingSet.ToString(LogSettings.DefaultCulture))
        SetElementValue(xe, "ProcessStartTime", XmlConvert.ToString(currentStats.ProcessStartTime, XmlDateTimeSerializationMode.Local))
        SetElementValue(xe, "RequestsExecuting", currentStats.RequestsExecuting.ToString(LogSettings.DefaultCulture))
        SetElementValue(xe, "RequestsQueued", currentStats.RequestsQueued.ToString(LogSettings.DefaultCulture))
        SetElementValue(xe, "RequestsRejected", currentStats.RequestsRejected.ToString(LogSettings.DefaultCulture))
        SetElementValue(xe, "ThreadCount", currentStats.ThreadCount.ToString(LogSettings.DefaultCulture))
        SetElementValue(xe, "WorkingSet", currentStats.WorkingSet.ToString(LogSettings.DefaultCulture))
        Return xe
    End Function

    Friend Shared Function RequestDetailsXml(ByVal xml As XmlDocument, ByVal request As HttpRequest) As XmlElement
        Dim xe As XmlElement = SetElementValue(xml.DocumentElement, "RequestDetails", "")

        ' The name comes from the thread principal, not the request. It is left out when empty.
        Dim authName As String = Threading.Thread.CurrentPrincipal.Identity.Name
        If Not (authName = String.Empty) Then
            SetElementValue(xe, "AuthenticatedName", authName)
        End If

        SetElementValue(xe, "RequestPath", request.Path)
        SetElementValue(xe, "RequestUrl", request.Url.OriginalString)
        SetElementValue(xe, "IsSecure", request.IsSecureConnection.ToString())
        SetElementValue(xe, "IsAuthenticated", request.IsAuthenticated.ToString())

        Try
            SetElementValue(xe, "AuthenticationType", request.LogonUserIdentity.AuthenticationType)
            SetElementValue(xe, "WindowsIdentityName", request.LogonUserIdentity.Name)
        Catch ex As InvalidOperationException
            ' No thread token found. This can occur if the XML document is being saved to the file system on a 
            ' background thread with no impersonating thread token (e.g if the Task Scheduler launched the 
            ' thread and it used the default credentials).  
            ' No action is required because these items will not be written to the XmlDocument. This is not 
            ' considered an error condition.
        End Try

        ' MembershipUserName is written only for authenticated requests. It falls back to the
        ' NotAvailable text when the membership lookup rejects the name or finds no user.
        If request.IsAuthenticated Then
            Try
                Dim user As MembershipUser = Membership.GetUser()
                SetElementValue(xe, "MembershipUserName", If(user IsNot Nothing, user.UserName, My.Resources.NotAvailable))
            Catch ex As ArgumentException
                'for the odd instance when the request is Authenticated but has no user name.
                ' Just report that we do not have a user name
                SetElementValue(xe, "MembershipUserName", My.Resources.NotAvailable)
            End Try
        End If

        SetElementValue(xe, "UserHostAddress", request.UserHostAddress)

        If request.UrlReferrer IsNot Nothing Then
            SetElementValue(xe, "UrlReferrer", request.UrlReferrer.OriginalString)
        End If

        SetElementValue(xe, "UserAgent", request.UserAgent)
        SetElementValue(xe, "CurrentCulture", Threading.Thread.CurrentThread.CurrentCulture.Name)
        SetElementValue(xe, "CurrentUICulture", Threading.Thread.CurrentThread.CurrentUICulture.Name)
        SetElementValue(xe, "HttpMethod", request.HttpMethod)
        SetElementValue(xe, "IsMobileDevice", request.Browser.IsMobileDevice.ToString())
        Return xe
    End Function

    Friend Shared Function ServerVariablesXml(ByVal xml As XmlDocument, ByVal variables As NameValueCollection) As XmlElement
        Dim control As XmlElement
        control = SetElementValue(xml.DocumentElement, "ServerVariables", "")
        Array.Sort(variables.AllKeys)

        Dim item As String
        Dim items() As String
        Dim element As XmlElement
        For Each key As String In variables.AllKeys
            items = variables.GetValues(key)
            ' Multiple values for one key are joined with no separator: "a" and "b" become "ab".
            ' The length check below runs on the joined result.
            item = String.Join("", items)
            If item.Length Then 'Does not show empty variables
                element = SetElementValue(control, "ServerVariable", "")
                SetElementValue(element, "Key", key)
                SetElementValue(element, "Value", item)
            End If
        Next
        Return control
    End Function

    Friend Shared Function ThreadInformationXml( _
        ByVal xml As XmlDocument, _
        ByVal threadInfo As WebThreadInformation _
        ) As XmlElement

        Dim xe As XmlElement = SetElementValue(xml.DocumentElement, "ThreadInformation", "")
        SetElementValue(xe, "IsImpersonating", threadInfo.IsImpersonating.ToString(LogSettings.DefaultCulture))
        SetElementValue(xe, "ThreadAccountName", threadInfo.ThreadAccountName)
        SetElementValue(xe, "ThreadID", threadInfo.ThreadID.ToString(LogSettings.DefaultCulture))
        Return xe
    End Function

    ''' <summary>
    ''' This overload exists so the root can be created before DocumentElement exists. The other
    ''' overload takes the document from parent instead.
    ''' </summary>
    Private Shared Function SetElementValue(ByVal doc As XmlDocument, ByRef parent As XmlElement, ByVal elementName As String, ByVal elementText As String) As XmlElement
        ' EncodeName turns names that are not valid XML into valid ones, e.g. "my key" becomes
        ' "my_x0020_key".
        Dim child As XmlElement = doc.CreateElement(XmlConvert.EncodeName(elementName))
        If (Not (elementText = String.Empty)) Then
            ' Text is stored HTML-encoded, so "<" is held as "&lt;" in InnerText.
            ' BasicEventInfoFromXml returns that encoded form. Empty text gives an element with no
            ' text node.
            child.InnerText = HttpUtility.HtmlEncode(elementText)
        End If
        If parent Is Nothing Then
            doc.AppendChild(child)
        Else
            parent.AppendChild(child)
        End If
        Return child
    End Function

    ''' <summary>
    ''' The parent must belong to a document, because OwnerDocument supplies the factory for the
    ''' child.
    ''' </summary>
    Friend Shared Function SetElementValue(ByRef parent As XmlElement, ByVal elementName As String, ByVal elementText As String) As XmlElement
        Dim doc As XmlDocument = parent.OwnerDocument
        Dim child As XmlElement = doc.CreateElement(XmlConvert.EncodeName(elementName))
        If (Not (elementText = String.Empty)) Then
            child.InnerText = HttpUtility.HtmlEncode(elementText)
        End If
        parent.AppendChild(child)
        Return child
    End Function

    ''' <summary>
    ''' Writes one exception into xmElement, then recurses into each inner exception nested inside
    ''' the previous one. The element names run InnerException, InnerException1, InnerException2,
    ''' and so on down the chain.
    ''' </summary>
    Private Shared Sub SetExceptionInnerXml( _
        ByVal xml As XmlDocument, _
        ByVal xmElement As XmlElement, _
        ByVal currentException As Exception, _
        ByVal level As Integer)

        If currentException Is Nothing Then
            Return
        End If

        SetElementValue(xmElement, "Message", currentException.Message)

        If currentException.GetType() IsNot Nothing Then
            SetElementValue(xmElement, "Type", currentException.GetType.FullName)
        End If

        If currentException.TargetSite IsNot Nothing Then
            SetElementValue(xmElement, "TargetSite", _
                String.Concat(currentException.TargetSite.DeclaringType.Name, ".", _
                currentException.TargetSite.Name))
        End If

        If currentException.StackTrace IsNot Nothing Then
            SetElementValue(xmElement, "StackTrace", currentException.StackTrace)
        End If

        Dim xe_extendedData As XmlElement
        Dim extendedInfo As DictionaryEntry

        ' ExtendedData is created only when Data holds at least one entry. Entries whose value is
        ' Nothing are skipped.
        If currentException.Data IsNot Nothing AndAlso currentException.Data.Count Then
            xe_extendedData = SetElementValue(xmElement, "ExtendedData", "")
            For Each extendedInfo In currentException.Data
                If extendedInfo.Value IsNot Nothing Then 'values are not nothing
                    SetElementValue(xe_extendedData, extendedInfo.Key.ToString(), extendedInfo.Value.ToString())
                End If
            Next
        End If

        If currentException.InnerException IsNot Nothing Then
            Dim levelString As String = String.Empty
            ' Level 0 gets no suffix, so the first inner exception is "InnerException" and the one
            ' below it "InnerException1".
            If Not level = 0 Then
                levelString = level.ToString(LogSettings.DefaultCulture)
            End If
            Dim xe_ie As XmlElement = xml.CreateElement(String.Concat("InnerException", levelString))
            xmElement.AppendChild(xe_ie)
            SetExceptionInnerXml(xml, xe_ie, currentException.InnerException, level + 1)
        End If
    End Sub

    ''' <summary>
    ''' Use this overload when no error message is needed. UnauthorizedAccessException and
    ''' XmlException still return False.
    ''' </summary>
    Friend Shared Function SaveXml(ByVal path As String, ByVal xm As XmlDocument) As Boolean
        Return SaveXml(path, xm, Nothing)
    End Function

    ''' <summary>
    ''' Returns True once the save succeeds. UnauthorizedAccessException during a request, and
    ''' XmlException, fill errorInformation and return False at once. An IOException sleeps and
    ''' retries. If every attempt fails, the loop ends and the function returns the default False.
    ''' </summary>
    Friend Shared Function SaveXml(ByVal path As String, ByVal xm As XmlDocument, ByRef errorInformation As InformationMessage) As Boolean
        For i As Integer = 0 To OpenFileIterations
            Try
                xm.Save(path)
                Return True
            Catch ex As UnauthorizedAccessException When Helper.CurrentRequest IsNot Nothing
                errorInformation = New InformationMessage(MessageTypes.ErrorMessage, RSManager.GetTextResource("ViewerErrorsXmlFile").Replace("{0}", ex.Message), 0)
                Return False
            Catch ex As XmlException
                errorInformation = New InformationMessage(MessageTypes.ErrorMessage, RSManager.GetTextResource("ViewerErrorsXml").Replace("{0}", ex.Message), 0)
                Return False
            Catch ex As IO.IOException
                'pause thread 30 milliseconds and try to save again
                System.Threading.Thread.Sleep(XmlUtilities.SleepTime)
            End Try
        Next
    End Function

    ''' <summary>
    ''' Returns the cached log document when present; otherwise loads it from path and caches it.
    ''' Callers all receive the same cached XmlDocument instance.
    ''' </summary>
    Friend Shared Function GetXmlFromFile(ByVal path As String) As XmlDocument
        Dim fileCacheName As String = My.Resources.EventXmlFileLogCacheName
        Dim xmlDoc As New XmlDocument()
        ' With no resolver, external DTDs and entities in the log file are not fetched.
        xmlDoc.XmlResolver = Nothing

        ' The cache is read once, so an entry dropped after this line cannot give Nothing.
        Dim cachedDoc As XmlDocument = CType(HttpRuntime.Cache(fileCacheName), XmlDocument)
        'only load if not yet in cache
        If cachedDoc Is Nothing Then
            'pause thread 30 milliseconds and try to open again; 
            'this handles the case of the file being written into
            For i As Integer = 0 To OpenFileIterations
                Try
                    xmlDoc.Load(path)
                    ' The entry is removed when the log file changes on disk. DateTime.MaxValue
                    ' with TimeSpan.Zero means it has no time-based expiry.
                    HttpRuntime.Cache.Insert(fileCacheName, xmlDoc, New CacheDependency(Helper.PathInfo(PathInfoTypes.LogFile)), DateTime.MaxValue, TimeSpan.Zero)
                    Exit For
                Catch ex As XmlException
                    'Backup LogFile
                    BackUpLogFile()
                    ' An unparsable log is moved aside and an empty EventLog document is returned.
                    ' That document is not cached.
                    Return CreateXmlDocument(True, "EventLog")
                Catch ex As IO.FileNotFoundException
                    ' FileNotFoundException derives from IOException, so this catch must stay
                    ' above the IOException catch or it would never run.
                    Return CreateXmlDocument(True, "EventLog")
                Catch ex As IO.IOException
                    ' If every attempt hits an IOException, the never-loaded xmlDoc is returned.
                    ' It has no DocumentElement.
                    System.Threading.Thread.Sleep(XmlUtilities.SleepTime)
                End Try
            Next i
        Else
            xmlDoc = cachedDoc
        End If

        'return cached file
        Return xmlDoc
    End Function

    ''' <summary>
    ''' Copies the log into a timestamped backup with a note inserted, then deletes the original.
    ''' The original stays when the backup cannot be written.
    ''' Returns False when there is no log file or the write fails.
    ''' </summary>
    Private Shared Function BackUpLogFile() As Boolean
        'Backup corrupt LogFile
        Dim logFileInFo As New System.IO.FileInfo(Helper.PathInfo(PathInfoTypes.LogFile))

        If logFileInFo.Exists Then
            'Create Stringbuilder that contains xml in logFile
            Dim sb As New StringBuilder()
            
            'Write into stringbuilder
            Using sr As StreamReader = logFileInFo.OpenText()
                ' The first line, normally the XML declaration, stays on top. The
                ' EventLogErrorComment note is placed after it.
                sb.AppendLine(sr.ReadLine())
                sb.AppendLine()
                sb.AppendLine(My.Resources.EventLogErrorComment)
                sb.AppendLine()
                sb.AppendLine(sr.ReadToEnd())
                sr.Close()
            End Using

            'Create back up log file and write from stringbuilder
            Dim logFileBackUp As String = Helper.PathInfo(PathInfoTypes.BackUpFile).Replace("{0}", DateTime.UtcNow.ToString("yyyy-MM-dd HH.mm.ss UTC", LogSettings.DefaultCulture))
            ' The original is deleted only after this write, so the next load finds no file and
            ' starts a fresh log. The timestamp uses dots because colons are not allowed in Windows
            ' file names. It has one-second precision, so a second backup in the same second
            ' overwrites the first.
            Using sw As New StreamWriter(logFileBackUp)
                Try
                    'Write to new file
                    sw.Write(sb.ToString())
                    sw.Flush()
                    sw.Close()
                    'Delete logFile
                    logFileInFo.Delete()
                    Return True
                Catch ex As IO.IOException
                    Return False
                End Try
            End Using
        End If
    End Function

    ''' <summary>
    ''' Returns Nothing when eventXml is Nothing or an XmlException occurs. Missing child elements
    ''' leave the corresponding property at its default.
    ''' </summary>
    Friend Shared Function BasicEventInfoFromXml(ByVal eventXml As XmlDocument) As BasicEventInformation
        If eventXml IsNot Nothing Then
            Dim xe_BaseDetails As XmlElement = CType(eventXml.DocumentElement.SelectSingleNode("BaseEventDetails"), XmlElement)
            Dim bei As New BasicEventInformation()
            Try
                Dim xe As XmlElement
                xe = CType(xe_BaseDetails.SelectSingleNode("ApplicationName"), XmlElement)
                If xe IsNot Nothing Then bei.ApplicationName = xe.InnerText

                xe = CType(xe_BaseDetails.SelectSingleNode("EventCode"), XmlElement)
                If xe IsNot Nothing Then
                    Dim s As String = xe.InnerText
                    Dim value As Integer = 0
                    ' TryParse uses the current culture and Parse the invariant culture. Text that
                    ' fails TryParse leaves EventCode at its default.
                    If Integer.TryParse(s, value) Then
                        bei.EventCode = Integer.Parse(xe.InnerText, CultureInfo.InvariantCulture)
                    End If
                End If

                xe = CType(xe_BaseDetails.SelectSingleNode("EventDetailCode"), XmlElement)
                If xe IsNot Nothing Then
                    Dim s As String = xe.InnerText
                    Dim value As Integer = 0
                    If Integer.TryParse(s, value) Then
                        bei.EventDetailCode = Integer.Parse(xe.InnerText, CultureInfo.InvariantCulture)
                    End If
                End If

                xe = CType(xe_BaseDetails.SelectSingleNode("EventType"), XmlElement)
                ' IsDefined matches enum names exactly, including case. Anything else, including a
                ' missing element, becomes Information.
                If xe IsNot Nothing AndAlso [Enum].IsDefined(GetType(EventLogTypes), xe.InnerText) Then
                    bei.EventType = CType([Enum].Parse(GetType(EventLogTypes), xe.InnerText), EventLogTypes)
                Else
                    bei.EventType = EventLogTypes.Information
                End If

                Try
                    xe = CType(xe_BaseDetails.SelectSingleNode("EventID"), XmlElement)
                    ' A value that is not a Guid gets a new random Guid on every call, so such an
                    ' event's ID is not the same across reads.
                    If xe IsNot Nothing Then bei.EventID = New Guid(xe.InnerText)
                Catch ex As FormatException
                    'An existing log file may contain the old int IDs. 
                    'So this is a gracefully degrades. In case of older log file, just change the ID to a guid
                    bei.EventID = Guid.NewGuid()
                Catch ex As OverflowException
                    'An existing log file may contain the old int IDs. 
                    'So this is a gracefully degrades. In case of older log file, just change the ID to a guid
                    bei.EventID = Guid.NewGuid()
                End Try

                Dim xe_Time As XmlElement = CType(xe_BaseDetails.SelectSingleNode("EventTimeUtc"), XmlElement)
                Try
                    ' An unparsable time is replaced by the current UTC time, so such events sort
                    ' as if they had just happened.
                    If xe_Time IsNot Nothing Then bei.EventTime = XmlConvert.ToDateTime(xe_Time.InnerText, XmlDateTimeSerializationMode.Utc)
                Catch ex As FormatException
                    'Events written to the log file before ShellX.3.0.82 are stored using the local time zone.
                    'This catch is a gracefully degrade. In case of older log file, just take it as UTC.
                    bei.EventTime = DateTime.UtcNow
                End Try

                xe = CType(xe_BaseDetails.SelectSingleNode("EventMessage"), XmlElement)
                If xe IsNot Nothing Then bei.EventMessage = xe.InnerText

            Catch ex As XmlException
                Return Nothing
            End Try

            Return bei
        End If
    End Function

#End Region
End Class
