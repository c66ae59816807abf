Imports System.Xml
Imports System.Web.Configuration
Imports System.Collections.Specialized
Imports System.Web.Management
Imports System.Web

''' <summary>
''' Health-monitoring provider that turns each raised event into a LogQueDetails item. It hands that
''' item to EventLogger either right away or in batches when buffering is on.
''' </summary>
Public NotInheritable Class LogProvider
  Inherits System.Web.Management.BufferedWebEventProvider

  Private _EventBuffer As New Queue(Of LogQueDetails)

  Public Overrides Sub Flush()
    SyncLock _EventBuffer
      EventLogger.LogFlushedEvents(_EventBuffer)
    End SyncLock
  End Sub
  Public Overrides Sub Initialize(ByVal name As String, ByVal config As System.Collections.Specialized.NameValueCollection)
    MyBase.Initialize(name, config)
  End Sub
  Public Overrides Sub ProcessEvent(ByVal eventRaised As System.Web.Management.WebBaseEvent)
    'Dont intercept any calls when in debug mode if the option is disabled.
    If System.Diagnostics.Debugger.IsAttached AndAlso LogSettings.DisableWhenDebug Then
      Return
    End If
    ' A Nothing result means a configured filter rejected the event.
    Dim objQue As LogQueDetails = CreateQueItem(eventRaised)
    'If details are null then exclude it from the logging
    If objQue Is Nothing Then
      Return
    End If
    ' The item is queued before the base call so that it is already present if the framework's
    ' buffer policy triggers ProcessEventFlush. The framework decides when flushes run; this queue
    ' holds the detail built here.
    If Me.UseBuffering Then
      ' Requests enqueue while the framework's flush thread drains, so both take the queue's lock.
      SyncLock _EventBuffer
        _EventBuffer.Enqueue(objQue)
      End SyncLock
      'Buffer limit reached. Flush everything.
      MyBase.ProcessEvent(eventRaised)
    Else
      'Don't buffer log it now.  
      EventLogger.LogEvent(objQue)
    End If
  End Sub
  Public Overrides Sub ProcessEventFlush(ByVal flushInfo As System.Web.Management.WebEventBufferFlushInfo)
    ' The discarded count lets the logger report events that the framework buffer dropped.
    SyncLock _EventBuffer
      EventLogger.LogFlushedEvents(_EventBuffer, flushInfo.EventsDiscardedSinceLastNotification)
    End SyncLock
  End Sub
  Public Overrides Sub Shutdown()
    ' Flushes the buffer so queued items are written before the provider is unloaded.
    Me.Flush()
  End Sub

#Region "Utility Members"
  ''' <summary>
  ''' Sources are tried in order: error events, then CustomEvent, then the current request's last
  ''' server error as a fallback.
  ''' </summary>
  Private Shared Function GetException(ByVal raisedEvent As WebBaseEvent) As Exception
    'Deal with the exception events
    Dim raisedError As WebBaseErrorEvent = TryCast(raisedEvent, WebBaseErrorEvent)
    If raisedError IsNot Nothing Then Return raisedError.ErrorException
    'Deal with the manual exeception types
    Dim raisedCustom As CustomEvent = TryCast(raisedEvent, CustomEvent)
    If raisedCustom Is Nothing = False Then Return raisedCustom.Exception
    'If the exception source was not found in the event recorded, try getting the last error from the web server
    If HttpContext.Current IsNot Nothing AndAlso HttpContext.Current.Server Is Nothing = False Then
      Dim objException As Exception = HttpContext.Current.Server.GetLastError
      If objException IsNot Nothing Then Return objException
    End If
    '-- Nothing found
    Return Nothing
  End Function
  Private Shared Function GetProcessInformation(ByVal raisedEvent As WebBaseEvent) As WebProcessInformation
    Dim raisedManagement As WebManagementEvent = TryCast(raisedEvent, WebManagementEvent)
    If raisedManagement IsNot Nothing Then Return raisedManagement.ProcessInformation
    Return Nothing
  End Function
  Private Shared Function GetProcessStatistics(ByVal raisedEvent As WebBaseEvent) As WebProcessStatistics
    Dim raisedHeartbeat As WebHeartbeatEvent = TryCast(raisedEvent, WebHeartbeatEvent)
    If raisedHeartbeat IsNot Nothing Then Return raisedHeartbeat.ProcessStatistics
    Return Nothing
  End Function
  Private Shared Function GetThreadInformation(ByVal raisedEvent As WebBaseEvent) As WebThreadInformation
    Dim raisedError As WebRequestErrorEvent = TryCast(raisedEvent, WebRequestErrorEvent)
    If raisedError IsNot Nothing Then Return raisedError.ThreadInformation
    Dim raisedBaseerror As WebErrorEvent = TryCast(raisedEvent, WebErrorEvent)
    If raisedBaseerror IsNot Nothing Then Return raisedBaseerror.ThreadInformation
    Return Nothing
  End Function
  Private Shared Function GetNameToAuthenticate(ByVal raisedEvent As WebBaseEvent) As String
    Dim raisedAuthentication As WebAuthenticationSuccessAuditEvent = TryCast(raisedEvent, WebAuthenticationSuccessAuditEvent)
    If raisedAuthentication IsNot Nothing Then Return raisedAuthentication.NameToAuthenticate
    Dim raisedFailedAuthentication As WebAuthenticationFailureAuditEvent = TryCast(raisedEvent, WebAuthenticationFailureAuditEvent)
    If raisedFailedAuthentication IsNot Nothing Then Return raisedFailedAuthentication.NameToAuthenticate
    Return String.Empty
  End Function
  ''' <summary>
  ''' Earlier checks win, so an event that matches more than one type gets the first matching type.
  ''' CustomEvent supplies its own type, and anything unmatched is logged as Information.
  ''' </summary>
  Private Shared Function GetLogType(ByVal raisedEvent As WebBaseEvent) As EventLogTypes
    'Check Events that have to be errors.
    'Errors ==========================================================
    Dim raisedError As WebBaseErrorEvent = TryCast(raisedEvent, WebBaseErrorEvent)
    If raisedError IsNot Nothing Then
      Return EventLogTypes.Error
    End If
    'Audit Events =====================================================
    Dim raisedAudit As WebSuccessAuditEvent = TryCast(raisedEvent, WebSuccessAuditEvent)
    If raisedAudit IsNot Nothing Then Return EventLogTypes.SuccessAudit
    Dim raisedAuditFailure As WebFailureAuditEvent = TryCast(raisedEvent, WebFailureAuditEvent)
    If raisedAuditFailure IsNot Nothing Then Return EventLogTypes.FailureAudit
    Dim raisedHeartbeat As WebHeartbeatEvent = TryCast(raisedEvent, WebHeartbeatEvent)
    If raisedHeartbeat IsNot Nothing Then Return EventLogTypes.Heartbeat
    'This may have the type within it
    Dim raisedCustom As CustomEvent = TryCast(raisedEvent, CustomEvent)
    If raisedCustom IsNot Nothing Then Return raisedCustom.EventType
    Return EventLogTypes.Information
  End Function
  ''' <summary>
  ''' Returns Nothing when the filters exclude the event.
  ''' </summary>
  Private Shared Function CreateQueItem(ByVal raisedEvent As WebBaseEvent) As LogQueDetails
    '-- Let the user customized app name and get only the first chars parametrized.
    Dim strApp As String = LogSettings.ApplicationName
    Dim strName As String = GetNameToAuthenticate(raisedEvent)
    ' Capped at 128 characters. The name is empty unless the event is an authentication audit.
    strName = strName.Substring(0, Math.Min(strName.Length, 128))
    '-- Use extra message if the user want to include it to the event or the base message.
    Dim bDetailed As Boolean = ViewerSettings.DetailedMessages
    Dim strOuterMessage As String = raisedEvent.Message
    '-- Create a log type
    Dim objLogType As EventLogTypes = GetLogType(raisedEvent)
    '-- Get the settings for the log type currently being processed.
    Dim objLogProfile As EventTypeLogProfile = LogSettings.LogProfiles.Find(Function(p) p.EventType = objLogType)
    ' Log types without a profile fall back to BaseEventDetails.
    Dim detailLevel As EventLogDetail = If(objLogProfile IsNot Nothing, objLogProfile.DetailLevel, EventLogDetail.BaseEventDetails)
    Dim bAppDetails As Boolean = LogLevel(detailLevel, EventLogDetail.ApplicationDetails)
    Dim bExDetails As Boolean = LogLevel(detailLevel, EventLogDetail.ExceptionDetails)
    Dim bFormDetails As Boolean = LogLevel(detailLevel, EventLogDetail.FormDetails)
    Dim bHeaderDetails As Boolean = LogLevel(detailLevel, EventLogDetail.HeadersDetails)
    Dim bProcessDetails As Boolean = LogLevel(detailLevel, EventLogDetail.ProcessDetails)
    Dim bStatistics As Boolean = LogLevel(detailLevel, EventLogDetail.ProcessStatistics)
    Dim bRequestDetails As Boolean = LogLevel(detailLevel, EventLogDetail.RequestDetails)
    Dim bServerVariables As Boolean = LogLevel(detailLevel, EventLogDetail.ServerVariables)

    '-- Start the xml object that will keep all the loggin detail information
    Dim xmlEvent As XmlDocument = XmlUtilities.CreateXmlDocument(False, "EventInformation")

    '-- Log application details
    If bAppDetails Then
      Dim appInfo As System.Web.Management.WebApplicationInformation = WebBaseEvent.ApplicationInformation
      If appInfo IsNot Nothing Then xmlEvent.DocumentElement.AppendChild(XmlUtilities.ApplicationDetailsXml(xmlEvent, appInfo))
    End If
    '-- Log process details
    If bProcessDetails Then
      Dim procInfo As WebProcessInformation = GetProcessInformation(raisedEvent)
      If procInfo IsNot Nothing Then xmlEvent.DocumentElement.AppendChild(XmlUtilities.ProcessInformationXml(xmlEvent, procInfo))
    End If
    '-- Log Statistics from the parameters sent by web server.
    If bStatistics Then
      Dim statistics As WebProcessStatistics = GetProcessStatistics(raisedEvent)
      If statistics IsNot Nothing Then xmlEvent.DocumentElement.AppendChild(XmlUtilities.ProcessStatisticsXml(xmlEvent, statistics))
    End If
    '-- Get the current request
    Dim req As HttpRequest = Helper.CurrentRequest
    '-- Log HTTP details
    If bRequestDetails AndAlso req IsNot Nothing Then xmlEvent.DocumentElement.AppendChild(XmlUtilities.RequestDetailsXml(xmlEvent, req))

    '-- Log Thread data when available
    If bExDetails Then
      Dim threadInfo As WebThreadInformation = GetThreadInformation(raisedEvent)
      If threadInfo IsNot Nothing Then xmlEvent.DocumentElement.AppendChild(XmlUtilities.ThreadInformationXml(xmlEvent, threadInfo))
    End If

    '-- Log the exception details in case the exception is present and is selected to be logged
    Dim objException As Exception = Nothing
    If bExDetails Then
      objException = GetException(raisedEvent)
      If objException Is Nothing = False Then
        'Exception
        xmlEvent.DocumentElement.AppendChild(XmlUtilities.ExceptionDetailsXml(xmlEvent, objException))
        ' With DetailedMessages on, the exception message replaces the event message.
        If bDetailed Then strOuterMessage = objException.Message
      End If
    End If
    '-- Log form details
    If bFormDetails AndAlso req IsNot Nothing AndAlso req.Form IsNot Nothing AndAlso req.Form.AllKeys.Length <> 0 Then
      xmlEvent.DocumentElement.AppendChild(XmlUtilities.FormDetailsXml(xmlEvent, req.Form))
    End If

    '-- Log header details
    If bHeaderDetails AndAlso req IsNot Nothing Then xmlEvent.DocumentElement.AppendChild(XmlUtilities.HeaderDetailsXml(xmlEvent, req.Headers))
    '-- Log server variables
    If bServerVariables AndAlso req IsNot Nothing Then xmlEvent.DocumentElement.AppendChild(XmlUtilities.ServerVariablesXml(xmlEvent, req.ServerVariables))

    '-- build all the basic information available from the event itself
    Dim objInfo As New BasicEventInformation
    objInfo.ApplicationName = strApp
    objInfo.EventCode = raisedEvent.EventCode
    objInfo.EventDetailCode = raisedEvent.EventDetailCode
    objInfo.EventID = raisedEvent.EventID
    ' Cut to MaxEventMessageSize characters before the base XML is built, so the XML and the
    ' sortable summary carry the same text.
    objInfo.EventMessage = strOuterMessage.Substring(0, Math.Min(strOuterMessage.Length, LogSettings.MaxEventMessageSize))
    objInfo.EventTime = raisedEvent.EventTimeUtc
    objInfo.EventType = objLogType

    ' Added last but prepended, so base details come first. Truncation removes from the end, so
    ' they are removed last.
    xmlEvent.DocumentElement.PrependChild(XmlUtilities.BaseEventDetailsXml(xmlEvent, raisedEvent, strApp, strName, objLogType, objInfo.EventMessage))

    'Check for filters to be applied.
    If LogSettings.Filters IsNot Nothing Then
      ' Filters see the full XML before truncation. With LogEvents, matching events are dropped.
      ' With NoAction, only matching events are kept. Any other action logs everything.
      Dim bIsMatch As Boolean = LogSettings.Filters.IsMatch(xmlEvent)
      Select Case LogSettings.Filters.DefaultAction
        Case LogFiltersDefaultActions.LogEvents
          If bIsMatch Then 'Data match and is wanted to not be logged.
            '-- Simple way of removing event. Just don't log it :-)
            Return Nothing
          End If
        Case LogFiltersDefaultActions.NoAction
          If Not bIsMatch Then 'Not data matched and need to be logged
            '-- Simple way of removing event. Just don't log it :-)
            Return Nothing
          End If
      End Select
    End If

    'Truncate if needed.
    Dim eventLenght As Integer = System.Text.Encoding.Default.GetByteCount(xmlEvent.OuterXml)
    If eventLenght > LogSettings.MaxEventXmlSize Then
      ' The attribute and the comment are added before the loop, so they count toward the size
      ' being reduced.
      xmlEvent.DocumentElement.SetAttribute("truncated", "true")
      Dim comment As XmlComment = xmlEvent.CreateComment(My.Resources.XmlDetailsExceededMaxSize.Replace("{0}", CStr(eventLenght)).Replace("{1}", CStr(LogSettings.MaxEventXmlSize)))
      xmlEvent.DocumentElement.PrependChild(comment)

      ' Each pass removes the deepest trailing piece. The last child's last element goes first,
      ' and the child itself is removed once it has no element left. The size is measured again
      ' after every removal.
      While eventLenght > LogSettings.MaxEventXmlSize
        Dim elem As XmlElement = CType(xmlEvent.DocumentElement.LastChild, XmlElement)
        If elem Is Nothing Then
          '-- No more child elements delete only text
          Dim txt As String = xmlEvent.DocumentElement.InnerText
          ' For example, a length of 5000, a maximum of 4000 and a resource text of 100 characters
          ' keeps the first 900 characters. A negative result is clamped to 0.
          Dim len As Integer = Math.Max(eventLenght - (LogSettings.MaxEventXmlSize + My.Resources.XmlDetailsExceededMaxSize.Length), 0)
          xmlEvent.DocumentElement.InnerText = txt.Substring(0, len)
        Else
          '-- Deal with automatically generated elements
          Dim innerElem As XmlElement = CType(elem.LastChild, XmlElement)
          If innerElem Is Nothing = False Then
            '-- If something is found in the inner most element delete the inner leaf to avoid xml exception due to bad formed xml.
            elem.RemoveChild(innerElem)
          Else
            xmlEvent.DocumentElement.RemoveChild(elem)
          End If
        End If
        eventLenght = System.Text.Encoding.Default.GetByteCount(xmlEvent.OuterXml)
      End While
    End If
    'Return the web que object
    Return New LogQueDetails(objInfo, xmlEvent)
  End Function
  ''' <summary>
  ''' True only when every bit of detail is set. For example, with detailLevel 5 (0101), detail 4
  ''' gives True and detail 6 gives False.
  ''' </summary>
  Private Shared Function LogLevel(ByVal detailLevel As EventLogDetail, ByVal detail As EventLogDetail) As Boolean
    Return (detailLevel And detail) = detail
  End Function
#End Region

End Class
