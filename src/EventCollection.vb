Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.IO.Compression
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Xml

''' <summary>
''' Holds one filter's view of the events in a single store. The cached lists are keyed by store, so
''' every instance that uses the same store shares them.
''' </summary>
Friend Class EventCollection


#Region " Fields "

  Private _LastUpdated As DateTime
  Private _Filter As EventFilter

#End Region


#Region " Properties "

  ''' <summary>
  ''' Gets or sets the Filter applied to the Events.
  ''' </summary>
  Friend Property Filter() As EventFilter
    Get
      Return _Filter
    End Get
    Set(ByVal value As EventFilter)
      _Filter = value
    End Set
  End Property

  ''' <summary>
  ''' Gets the date and time (UTC) at which the Events were last retrieved.
  ''' </summary>
  Friend Property LastUpdated() As DateTime
    Get
      Return _LastUpdated
    End Get
    Set(ByVal value As DateTime)
      _LastUpdated = value
    End Set
  End Property

#End Region


#Region " Constructor "

  ''' <summary>
  ''' Initializes a new instance of the EventCollection class.
  ''' </summary>
  Public Sub New(ByVal filter As EventFilter)
    _Filter = filter
    ' LastUpdated starts at construction time, before any events have been read.
    _LastUpdated = DateTime.UtcNow
  End Sub


#End Region


#Region " Internal Methods "

  ''' <summary>
  ''' Generates a decompressed XML string from a Byte array.
  ''' </summary>
  ''' <param name="decompress">A Byte array containing compressed XML text.</param>
  ''' <returns>A String containing decompressed XML text.</returns>
  Friend Shared Function DecompressToString(ByVal decompress As Byte()) As String
    Using decompressStream As New MemoryStream(decompress)
      ' The bytes are read as a raw Deflate stream with no gzip header, so the stored data must
      ' have been written as raw Deflate.
      Using deflate As New DeflateStream(decompressStream, CompressionMode.Decompress)
        ' The text is decoded as UTF-8; StreamReader still honours a byte order mark if one is
        ' present.
        Using textReader As New StreamReader(deflate, Encoding.UTF8)
          Return textReader.ReadToEnd()
        End Using
      End Using
    End Using
  End Function

  ''' <summary>
  ''' Removes the Event Information Collection from the Cache.
  ''' </summary>
  Friend Sub ClearFromCache()
    ' Cache keys carry the store name, so each store has its own cached list and collection.
    HttpRuntime.Cache.Remove(My.Resources.EventListCacheName & _Filter.Store.ToString)
    HttpRuntime.Cache.Remove(My.Resources.EventCollectionCacheName & _Filter.Store.ToString)
  End Sub

#End Region


  ''' <summary>
  ''' Clears the Events in the Filtered List (with the matching Filter's TrustLevel) from the Events Log.
  ''' </summary>
  ''' <param name="level">The minimum TrustLevel at which this action can be taken.</param>
  ''' <param name="errorInformation"></param>
  ''' <returns>An Int32 value containing the number of Events cleared.</returns>
  Friend Function ClearEventsFromLog(ByVal level As TrustLevels, _
    ByRef errorInformation As InformationMessage) As Integer
    Dim returnValue As Integer

    ' Only High trust clears anything; any other level returns 0 and leaves both the log and the
    ' cache alone.
    If level = TrustLevels.High Then
      ' The items deleted are exactly those the current filter selects, including the type, date
      ' and text filters.
      Dim items As List(Of BasicEventInformation) = FilteredEvents(errorInformation)

      ' Delete entries according to where they are stored.
      Select Case _Filter.Store
        Case LogTargets.ToMSSQL
          ' For LogTargets.NoAction no case runs, so returnValue stays 0 and the cache is left as
          ' it is.
          returnValue = ClearEventsFromMSSQLDatabaseLog(items, errorInformation)
        Case LogTargets.ToFile
          returnValue = ClearEventsFromXmlLog(items, errorInformation)
        Case LogTargets.ToMemory
          returnValue = ClearEventsFromMemory(items, errorInformation)
      End Select

      ' Clear from Cache so it will refreshed.
      If Not returnValue = 0 Then HttpRuntime.Cache.Remove(My.Resources.EventListCacheName & _Filter.Store.ToString)
    End If

    Return returnValue
  End Function

  ''' <summary>
  ''' Deletes a single Event from the Log according to the ID.
  ''' </summary>
  ''' <param name="id">A String containing the Event ID.</param>
  ''' <param name="enableDelete">A Boolean value indicating whether the Viewer is set to enable the removal of single entries.</param>
  ''' <param name="errorInformation"></param>
  ''' <returns>An Int32 value containing the number of Events cleared.</returns>
  Public Function DeleteSingleEventFromLog(ByVal id As String, ByVal enableDelete As Boolean, _
    ByRef errorInformation As InformationMessage) As Integer
    
    Dim returnValue As Integer

    ' With single deletion disabled, nothing is removed and 0 is returned.
    If enableDelete Then
      ' Delete entry according to where it is stored.
      Select Case _Filter.Store
        Case LogTargets.ToMSSQL
          returnValue = DeleteSingleEventFromMSSQLDatabase(id, errorInformation)
        Case LogTargets.ToFile
          returnValue = DeleteSingleEventFromXmlFile(id, errorInformation)
        Case LogTargets.ToMemory
          returnValue = DeleteSingleEventFromMemory(id, errorInformation)
      End Select

      ' Clear from Cache so it will refreshed.
      If Not returnValue = 0 Then ClearFromCache()
    End If

    Return returnValue
  End Function

  ''' <summary>
  ''' Returns the events for the filter's store, narrowed by type, date range and search text, then
  ''' sorted if a sort is set.
  ''' </summary>
  Public Function FilteredEvents(ByRef errorInformation As InformationMessage) As List(Of BasicEventInformation)
    Dim events As List(Of BasicEventInformation) = GetEventsFromLog(_Filter.EarliestDate, errorInformation)
    ' GetRange returns a new list holding the same event objects. The RemoveAll and Sort calls
    ' below therefore change only this copy and never the EventList held in the cache.
    Dim filtered As List(Of BasicEventInformation) = events.GetRange(0, events.Count)

    If Not _Filter.Audits Then
      ' Both audit kinds are governed by the single Audits flag.
      filtered.RemoveAll(Function(e As BasicEventInformation) (e.EventType = EventLogTypes.FailureAudit OrElse e.EventType = EventLogTypes.SuccessAudit))
    End If

    If Not _Filter.Errors Then filtered.RemoveAll(Function(e As BasicEventInformation) (e.EventType = EventLogTypes.Error))
    If Not _Filter.Information Then filtered.RemoveAll(Function(e As BasicEventInformation) (e.EventType = EventLogTypes.Information))
    If Not _Filter.Warnings Then filtered.RemoveAll(Function(e As BasicEventInformation) (e.EventType = EventLogTypes.Warning))
    If Not _Filter.Heartbeats Then filtered.RemoveAll(Function(e As BasicEventInformation) (e.EventType = EventLogTypes.Heartbeat))

    ' Change search parameters to account for the LatestDate and Regular Expression searching.
    filtered.RemoveAll(Function(e As BasicEventInformation) (e.EventTime >= _Filter.EarliestDate AndAlso e.EventTime < _Filter.LatestDate) = False)
    ' In Visual Basic, Nothing compares equal to String.Empty, so a null search string also skips
    ' text filtering.
    If _Filter.SearchString <> String.Empty Then
      If _Filter.IsRegex Then
        If _Filter.TextIsMatch Then
          ' An invalid pattern makes Regex.IsMatch throw ArgumentException on its first call,
          ' before RemoveAll removes anything. The text filter is then skipped and the list keeps
          ' only the type and date filtering.
          Try
            Select Case _Filter.TextOption
              Case TextFilterOptions.AllAvailable
                ' With a matching search over all fields, an event stays when at least one of the
                ' four fields matches.
                filtered.RemoveAll(Function(e As BasicEventInformation) (Regex.IsMatch(e.ApplicationName, _Filter.SearchString) = False _
                  AndAlso Regex.IsMatch(e.EventMessage, _Filter.SearchString) = False _
                  AndAlso Regex.IsMatch(e.EventCode.ToString(LogSettings.DefaultCulture), _Filter.SearchString) = False _
                  AndAlso Regex.IsMatch(e.EventDetailCode.ToString(LogSettings.DefaultCulture), _Filter.SearchString) = False))
              Case TextFilterOptions.ApplicationName
                filtered.RemoveAll(Function(e As BasicEventInformation) Regex.IsMatch(e.ApplicationName, _Filter.SearchString) = False)
              Case TextFilterOptions.EventCode
                filtered.RemoveAll(Function(e As BasicEventInformation) Regex.IsMatch(e.EventCode.ToString(LogSettings.DefaultCulture), _Filter.SearchString) = False)
              Case TextFilterOptions.EventDetailCode
                filtered.RemoveAll(Function(e As BasicEventInformation) Regex.IsMatch(e.EventDetailCode.ToString(LogSettings.DefaultCulture), _Filter.SearchString) = False)
              Case TextFilterOptions.EventMessage
                filtered.RemoveAll(Function(e As BasicEventInformation) Regex.IsMatch(e.EventMessage, _Filter.SearchString) = False)
            End Select
          Catch ex As ArgumentException
            ' Ignore the regex exception.
          End Try
        Else
          Try
            Select Case _Filter.TextOption
              Case TextFilterOptions.AllAvailable
                ' With a non-matching search over all fields, an event is removed only when the
                ' pattern matches all four fields. An event that fails to match any one of them
                ' stays.
                filtered.RemoveAll(Function(e As BasicEventInformation) (Regex.IsMatch(e.ApplicationName, _Filter.SearchString) _
                  AndAlso Regex.IsMatch(e.EventMessage, _Filter.SearchString) _
                  AndAlso Regex.IsMatch(e.EventCode.ToString(LogSettings.DefaultCulture), _Filter.SearchString) _
                  AndAlso Regex.IsMatch(e.EventDetailCode.ToString(LogSettings.DefaultCulture), _Filter.SearchString)))
              Case TextFilterOptions.ApplicationName
                filtered.RemoveAll(Function(e As BasicEventInformation) Regex.IsMatch(e.ApplicationName, _Filter.SearchString) = True)
              Case TextFilterOptions.EventCode
                filtered.RemoveAll(Function(e As BasicEventInformation) Regex.IsMatch(e.EventCode.ToString(LogSettings.DefaultCulture), _Filter.SearchString) = True)
              Case TextFilterOptions.EventDetailCode
                filtered.RemoveAll(Function(e As BasicEventInformation) Regex.IsMatch(e.EventDetailCode.ToString(LogSettings.DefaultCulture), _Filter.SearchString) = True)
              Case TextFilterOptions.EventMessage
                filtered.RemoveAll(Function(e As BasicEventInformation) Regex.IsMatch(e.EventMessage, _Filter.SearchString) = True)
            End Select
          Catch ex As ArgumentException
            ' Ignore the regex exception.
          End Try
        End If
      Else
        If _Filter.TextIsMatch Then
          Select Case _Filter.TextOption
            Case TextFilterOptions.AllAvailable
              ' Plain searches are ordinal, so they are case-sensitive and independent of culture.
              filtered.RemoveAll(Function(e As BasicEventInformation) (e.ApplicationName.IndexOf(_Filter.SearchString, StringComparison.Ordinal) = -1 _
                AndAlso e.EventMessage.IndexOf(_Filter.SearchString, StringComparison.Ordinal) = -1 _
                AndAlso e.EventCode.ToString(LogSettings.DefaultCulture).IndexOf(_Filter.SearchString, StringComparison.Ordinal) = -1 _
                AndAlso e.EventDetailCode.ToString(LogSettings.DefaultCulture).IndexOf(_Filter.SearchString, StringComparison.Ordinal) = -1))
            Case TextFilterOptions.ApplicationName
              filtered.RemoveAll(Function(e As BasicEventInformation) e.ApplicationName.IndexOf(_Filter.SearchString, StringComparison.Ordinal) = -1)
            Case TextFilterOptions.EventCode
              filtered.RemoveAll(Function(e As BasicEventInformation) e.EventCode.ToString(LogSettings.DefaultCulture).IndexOf(_Filter.SearchString, StringComparison.Ordinal) = -1)
            Case TextFilterOptions.EventDetailCode
              filtered.RemoveAll(Function(e As BasicEventInformation) e.EventDetailCode.ToString(LogSettings.DefaultCulture).IndexOf(_Filter.SearchString, StringComparison.Ordinal) = -1)
            Case TextFilterOptions.EventMessage
              filtered.RemoveAll(Function(e As BasicEventInformation) e.EventMessage.IndexOf(_Filter.SearchString, StringComparison.Ordinal) = -1)
          End Select
        Else
          Select Case _Filter.TextOption
            Case TextFilterOptions.AllAvailable
              filtered.RemoveAll(Function(e As BasicEventInformation) (e.ApplicationName.IndexOf(_Filter.SearchString, StringComparison.Ordinal) <> -1 _
                AndAlso e.EventMessage.IndexOf(_Filter.SearchString, StringComparison.Ordinal) <> -1 _
                AndAlso e.EventCode.ToString(LogSettings.DefaultCulture).IndexOf(_Filter.SearchString, StringComparison.Ordinal) <> -1 _
                AndAlso e.EventDetailCode.ToString(LogSettings.DefaultCulture).IndexOf(_Filter.SearchString, StringComparison.Ordinal) <> -1))
            Case TextFilterOptions.ApplicationName
              filtered.RemoveAll(Function(e As BasicEventInformation) e.ApplicationName.IndexOf(_Filter.SearchString, StringComparison.Ordinal) <> -1)
            Case TextFilterOptions.EventCode
              filtered.RemoveAll(Function(e As BasicEventInformation) e.EventCode.ToString(LogSettings.DefaultCulture).IndexOf(_Filter.SearchString, StringComparison.Ordinal) <> -1)
            Case TextFilterOptions.EventDetailCode
              filtered.RemoveAll(Function(e As BasicEventInformation) e.EventDetailCode.ToString(LogSettings.DefaultCulture).IndexOf(_Filter.SearchString, StringComparison.Ordinal) <> -1)
            Case TextFilterOptions.EventMessage
              filtered.RemoveAll(Function(e As BasicEventInformation) e.EventMessage.IndexOf(_Filter.SearchString, StringComparison.Ordinal) <> -1)
          End Select
        End If
      End If
    End If

    ' Sorting runs after filtering, so it works on the smaller list.
    If _Filter.SortBy <> EventSortOption.None Then
      Dim eventSorter As New EventSorting(_Filter.SortBy, _Filter.SortAscending)
      filtered.Sort(AddressOf eventSorter.Compare)
    End If

    Return filtered
  End Function

  Public Function GetSingleBaseEventDetails(ByVal id As String, ByRef errorInformation As InformationMessage) As BasicEventInformation
    ' Guid.ToString gives the lower-case hyphenated form. An id in any other form, such as with
    ' braces or in upper case, is not found here and falls through to the store lookup below.
    Dim value As BasicEventInformation = FilteredEvents(errorInformation).Find(Function(e As BasicEventInformation) (e.EventID.ToString = id))
    Dim x As XmlDocument = Nothing

    ' An event outside the current filter is still returned, built from the full record read from
    ' the store.
    If value IsNot Nothing Then
      Return value
    Else
      Select Case _Filter.Store
        Case LogTargets.ToMSSQL
          x = GetSingleEventFromMSSQLDatabase(id, errorInformation)
        Case LogTargets.ToFile
          x = GetSingleEventFromXmlFile(id, errorInformation)
        Case LogTargets.ToMemory
          x = GetSingleEventFromMemory(id, errorInformation)
      End Select

      Return XmlUtilities.BasicEventInfoFromXml(x)
    End If
  End Function

  ''' <summary>
  ''' Gets the corresponding Event from the Events Log.
  ''' </summary>
  ''' <param name="id">A String containing the Event ID value.</param>
  ''' <param name="errorInformation"></param>
  ''' <returns>An XmlDocument containing the Event.</returns>
  Public Function GetSingleEventFromLog(ByVal id As String, ByRef errorInformation As InformationMessage) As XmlDocument
    ' Return the Event.
    Select Case _Filter.Store
      Case LogTargets.ToMSSQL
        Return GetSingleEventFromMSSQLDatabase(id, errorInformation)
      Case LogTargets.ToFile
        Return GetSingleEventFromXmlFile(id, errorInformation)
      Case LogTargets.ToMemory
        Return GetSingleEventFromMemory(id, errorInformation)
    End Select

    ' Reached for LogTargets.NoAction or any store not listed above.
    Return Nothing
  End Function

  ''' <summary>
  ''' Gets a string containing the corresponding Events from the Events Log.
  ''' </summary>
  ''' <param name="id">A String containing the Event ID value.</param>
  ''' <param name="errorInformation"></param>
  ''' <returns>A String containing the Event.</returns>
  Public Function GetSingleEventXmlFromLog(ByVal id As String, ByRef errorInformation As InformationMessage) As String
    ' Return the Event.
    Select Case _Filter.Store
      Case LogTargets.ToMSSQL
        Return GetSingleEventXmlFromMSSQLDatabase(id, errorInformation)
      Case LogTargets.ToFile
        Return GetSingleEventXmlFromXmlFile(id, errorInformation)
      Case LogTargets.ToMemory
        Return GetSingleEventXmlFromMemory(id, errorInformation)
    End Select

    ' Reached for LogTargets.NoAction or any store not listed above.
    Return Nothing
  End Function


#Region " Private Methods "

  ''' <summary>
  ''' Clears the Events in the List from the MS SQL Database.
  ''' </summary>
  ''' <param name="items">A List(Of BasicEventInformation) containing the items to delete.</param>
  ''' <param name="errorInformation"></param>
  ''' <returns>An Int32 value containing the number of entries deleted.</returns>
  Private Shared Function ClearEventsFromMSSQLDatabaseLog(ByVal items As List(Of BasicEventInformation), _
      ByRef errorInformation As InformationMessage) As Integer
    Return DataManager.ClearEventsFromLogByIDs(items, errorInformation)
  End Function

  ''' <summary>
  ''' Clears the matching Events in the List from the XML Log.
  ''' </summary>
  ''' <param name="items">A List(Of BasicEventInformation) containing the items to delete.</param>
  ''' <param name="errorInformation"></param>
  ''' <returns>An Int32 value containing the number of entries deleted.</returns>
  Private Shared Function ClearEventsFromXmlLog(ByVal items As List(Of BasicEventInformation), _
      ByRef errorInformation As InformationMessage) As Integer
    Dim value As Integer
    Dim filePath As String = Helper.PathInfo(PathInfoTypes.LogFile)
    Dim xml As XmlDocument = XmlUtilities.GetXmlFromFile(filePath)

    ' A missing or unreadable file gives 0 and leaves errorInformation untouched.
    If xml Is Nothing Then Return value

    Try
      Dim rootElement As XmlElement = xml.DocumentElement

      For Each e As BasicEventInformation In items
        ' The single-event XPath is built by putting the GUID text in place of {0}.
        Dim eventElement As XmlElement = rootElement.SelectSingleNode(My.Resources.EventLogSingleEventXpath.Replace("{0}", e.EventID.ToString))

        If eventElement IsNot Nothing Then
          ' Removing through ParentNode works at whatever depth the XPath matches, not only for
          ' direct children of the root.
          eventElement.ParentNode.RemoveChild(eventElement)
          value += 1
        End If
      Next

      ' The file is written once after all removals rather than once per event. Nothing counts
      ' as removed if it cannot be saved.
      If Not XmlUtilities.SaveXml(filePath, xml, errorInformation) Then value = 0
    Catch ex As XmlException
      ' The message carries the number of nodes removed before the XML error.
      errorInformation = New InformationMessage(MessageTypes.ErrorMessage, _
        RSManager.GetTextResource("ViewerErrorsXml").Replace("{0}", ex.Message), value)
    End Try

    Return value
  End Function

  ''' <summary>
  ''' Clears the matching Events in the List from the Cached XML Log.
  ''' </summary>
  ''' <param name="items">A List(Of BasicEventInformation) containing the items to delete.</param>
  ''' <param name="errorInformation"></param>
  ''' <returns>An Int32 value containing the number of entries deleted.</returns>
  Private Shared Function ClearEventsFromMemory(ByVal items As List(Of BasicEventInformation), _
      ByRef errorInformation As InformationMessage) As Integer
    Dim cacheName As String = My.Resources.EventXmlMemoryCacheName
    Dim value As Integer
    Dim xml As XmlDocument = Nothing

    If HttpRuntime.Cache(cacheName) IsNot Nothing Then
      Try
        xml = DirectCast(HttpRuntime.Cache(cacheName), XmlDocument)
      Catch ex As XmlException
        ' Ignore cache error.
      End Try
    End If

    If xml Is Nothing Then Return value

    Try
      Dim rootElement As XmlElement = xml.DocumentElement

      For Each e As BasicEventInformation In items
        Dim eventElement As XmlElement = rootElement.SelectSingleNode(My.Resources.EventLogSingleEventXpath.Replace("{0}", e.EventID.ToString))

        If eventElement IsNot Nothing Then
          eventElement.ParentNode.RemoveChild(eventElement)
          value += 1
        End If
      Next

      ' Date.MaxValue and TimeSpan.Zero give the entry no absolute and no sliding expiry. The
      ' in-memory log stays until it is removed or the cache evicts it.
      HttpRuntime.Cache.Insert( _
        cacheName, _
        xml, _
        Nothing, _
        Date.MaxValue, _
        TimeSpan.Zero _
      )
    Catch ex As XmlException
      errorInformation = New InformationMessage(MessageTypes.ErrorMessage, _
        RSManager.GetTextResource("ViewerErrorsXml").Replace("{0}", ex.Message), value)
    End Try

    Return value
  End Function

  ''' <summary>
  ''' Deletes an Event from the MS SQL Database.
  ''' </summary>
  ''' <param name="id">A String containing the Event ID.</param>
  ''' <param name="deleteInfo"></param>
  ''' <returns>An Int32 value containing the number of deleted entries.</returns>
  Private Shared Function DeleteSingleEventFromMSSQLDatabase(ByVal id As String, _
      ByRef deleteInfo As InformationMessage) As Integer
    Return DataManager.ClearEventsFromLogByIDs(id, deleteInfo)
  End Function

  ''' <summary>
  ''' Deletes an Event from the XML Log.
  ''' </summary>
  ''' <param name="id">A String containing the Event ID.</param>
  ''' <param name="errorInformation"></param>
  ''' <returns>An Int32 value containing the number of deleted entries.</returns>
  Private Shared Function DeleteSingleEventFromXmlFile(ByVal id As String, _
      ByRef errorInformation As InformationMessage) As Integer
    Dim value As Integer
    Dim filePath As String = Helper.PathInfo(PathInfoTypes.LogFile)
    Dim xml As XmlDocument = XmlUtilities.GetXmlFromFile(filePath)

    If xml Is Nothing Then Return value

    Try
      Dim rootElement As XmlElement = xml.DocumentElement
      Dim eventElement As XmlElement = rootElement.SelectSingleNode(My.Resources.EventLogSingleEventXpath.Replace("{0}", id))

      If eventElement IsNot Nothing Then
        eventElement.ParentNode.RemoveChild(eventElement)

        ' The deletion is counted only if the file was saved.
        If XmlUtilities.SaveXml(filePath, xml, errorInformation) Then
          value += 1
        End If
      End If
    Catch ex As XmlException
      errorInformation = New InformationMessage(MessageTypes.ErrorMessage, _
        RSManager.GetTextResource("ViewerErrorsXml").Replace("{0}", ex.Message), 0)
    End Try

    Return value
  End Function

  ''' <summary>
  ''' Deletes an Event from the Cached XML Log.
  ''' </summary>
  ''' <param name="id">A String containing the Event ID.</param>
  ''' <param name="errorInformation"></param>
  ''' <returns>An Int32 value containing the number of deleted entries.</returns>
  Private Shared Function DeleteSingleEventFromMemory(ByVal id As String, _
      ByRef errorInformation As InformationMessage) As Integer
    Dim cacheName As String = My.Resources.EventXmlMemoryCacheName
    Dim value As Integer
    Dim xml As XmlDocument = Nothing

    If HttpRuntime.Cache(cacheName) IsNot Nothing Then
      Try
        xml = DirectCast(HttpRuntime.Cache(cacheName), XmlDocument)
      Catch ex As XmlException
        ' Ignore cache error.
      End Try
    End If

    If xml Is Nothing Then Return value

    Try
      Dim rootElement As XmlElement = xml.DocumentElement
      Dim eventElement As XmlElement = rootElement.SelectSingleNode(My.Resources.EventLogSingleEventXpath.Replace("{0}", id))

      If eventElement IsNot Nothing Then
        eventElement.ParentNode.RemoveChild(eventElement)
        ' The entry is reinserted with no expiry, as in ClearEventsFromMemory.
        HttpRuntime.Cache.Insert( _
          cacheName, _
          xml, _
          Nothing, _
          Date.MaxValue, _
          TimeSpan.Zero _
        )

        value += 1
      End If
    Catch ex As XmlException
      errorInformation = New InformationMessage(MessageTypes.ErrorMessage, _
        RSManager.GetTextResource("ViewerErrorsXml").Replace("{0}", ex.Message), 0)
    End Try

    Return value
  End Function

  ''' <summary>
  ''' Gets the Events from the MS SQL Database.
  ''' </summary>
  ''' <param name="startDate">The earliest date on which to begin.</param>
  ''' <param name="endDate">The last date on which to end.</param>
  ''' <param name="errorInformation"></param>
  ''' <returns>A List(Of BasicEventInformation) containing the information about the retrieved Events.</returns>
  Private Shared Function GetBasicInformationFromMSSQLDatabase(ByVal startDate As DateTime, _
    ByVal endDate As DateTime, ByRef errorInformation As InformationMessage) As List(Of BasicEventInformation)
    Dim value As New List(Of BasicEventInformation)
    Dim eventInfo As BasicEventInformation
    Dim eventsTable As DataTable

    ' Check connection string.
    If LogSettings.ConnectionStringName = String.Empty Then Return value

    ' Get the events from the log.
    eventsTable = New DataTable
    ' The table's Locale is set so its values follow DefaultCulture.
    eventsTable.Locale = LogSettings.DefaultCulture

    Call DataManager.SelectEventsFromLog(startDate, endDate, eventsTable, errorInformation)

    ' Cycle through entries, creating a List(Of BasicEventInformation) to return.
    For Each entry As DataRow In eventsTable.Rows
      eventInfo = New BasicEventInformation()
      eventInfo.ApplicationName = CStr(entry("ApplicationName"))
      eventInfo.EventCode = CInt(entry("EventCode"))
      eventInfo.EventDetailCode = CInt(entry("EventDetailCode"))
      ' The EventID column is read as text and must hold a GUID string.
      eventInfo.EventID = New Guid(CStr(entry("EventID")))
      ' Messages from SQL Server are HTML-encoded here, whereas the XML readers take
      ' EventMessage.InnerXml as stored.
      eventInfo.EventMessage = HttpUtility.HtmlEncode(CStr(entry("EventMessage")))
      eventInfo.EventTime = CDate(entry("EventTime"))
      eventInfo.EventType = CType(entry("EventType"), EventLogTypes)

      value.Add(eventInfo)
    Next

    Return value
  End Function

  ''' <summary>
  ''' Gets the Events from the Cached XML Log.
  ''' </summary>
  ''' <param name="startDate">The earliest date on which to begin.</param>
  ''' <param name="endDate">The last date on which to end.</param>
  ''' <param name="errorInformation"></param>
  ''' <returns>A List(Of BasicEventInformation) containing the information about the retrieved Events.</returns>
  Friend Shared Function GetBasicInformationFromMemory(ByVal startDate As DateTime, _
      ByVal endDate As DateTime, _
      ByRef errorInformation As InformationMessage) As List(Of BasicEventInformation)
    Dim value As New List(Of BasicEventInformation)
    Dim events As XmlNodeList
    Dim rootElement As XmlElement
    Dim xml As XmlDocument = Nothing
    Dim cacheName As String = My.Resources.EventXmlMemoryCacheName

    ' With no cached document, an empty EventLog document stands in, so the method returns an
    ' empty list instead of failing.
    If HttpRuntime.Cache(cacheName) IsNot Nothing Then
      Try
        xml = DirectCast(HttpRuntime.Cache(cacheName), XmlDocument)
      Catch ex As XmlException
        ' Reset cache.
        xml = XmlUtilities.CreateXmlDocument(True, "EventLog")
      End Try
    Else
      xml = XmlUtilities.CreateXmlDocument(True, "EventLog")
    End If

    ' Check whether the XML contains Event entries.
    If Not xml.DocumentElement.HasChildNodes Then Return value

    rootElement = xml.DocumentElement

    ' Get all entries that exist between the two dates provided.
    events = rootElement.SelectNodes("EventInformation/BaseEventDetails")

    For Each e As XmlElement In events
      Try
        Dim eventTime As XmlNode = e.SelectSingleNode("EventTimeUtc")

        If eventTime IsNot Nothing Then
          Dim eventInfo As New BasicEventInformation()

          ' Utc mode returns the time as UTC, matching the DateTime.UtcNow values used for the
          ' range bounds.
          eventInfo.EventTime = XmlConvert.ToDateTime(eventTime.InnerText, XmlDateTimeSerializationMode.Utc)

          ' Check that the event falls within the range of dates.
          If eventInfo.EventTime >= startDate AndAlso eventInfo.EventTime <= endDate Then
            Dim applicationName As XmlNode = e.SelectSingleNode("ApplicationName")
            Dim eventCode As XmlNode = e.SelectSingleNode("EventCode")
            Dim eventDetailCode As XmlNode = e.SelectSingleNode("EventDetailCode")
            Dim eventID As XmlNode = e.SelectSingleNode("EventID")
            Dim eventMessage As XmlNode = e.SelectSingleNode("EventMessage")
            Dim eventType As XmlNode = e.SelectSingleNode("EventType")

            If applicationName IsNot Nothing Then eventInfo.ApplicationName = applicationName.InnerText
            If eventCode IsNot Nothing Then eventInfo.EventCode = CInt(eventCode.InnerText)
            If eventDetailCode IsNot Nothing Then eventInfo.EventDetailCode = CInt(eventDetailCode.InnerText)
            If eventID IsNot Nothing Then eventInfo.EventID = New Guid(eventID.InnerText)
            ' InnerXml keeps any markup and entity escapes inside the element as they appear in
            ' the XML.
            If eventMessage IsNot Nothing Then eventInfo.EventMessage = eventMessage.InnerXml
            ' EventType is stored by member name and parsed case-sensitively. A name that is not
            ' in EventLogTypes throws ArgumentException, which the handlers below do not catch.
            If eventType IsNot Nothing Then eventInfo.EventType = CType(System.Enum.Parse(GetType(EventLogTypes), eventType.InnerText), EventLogTypes)

            value.Add(eventInfo)
          End If
        End If
      Catch ex As NullReferenceException
        ' Each faulty entry overwrites errorInformation, so only the last one is reported; the
        ' remaining entries are still read.
        errorInformation = New InformationMessage(MessageTypes.ErrorMessage, _
          RSManager.GetTextResource("ViewerErrorsXmlFile").Replace("{0}", ex.Message), 0)
      Catch ex As XmlException
        errorInformation = New InformationMessage(MessageTypes.ErrorMessage, _
          RSManager.GetTextResource("ViewerErrorsXml").Replace("{0}", ex.Message), 0)
      End Try
    Next

    Return value
  End Function

  ''' <summary>
  ''' Gets the Events from the XML Log.
  ''' </summary>
  ''' <param name="startDate">The earliest date on which to begin.</param>
  ''' <param name="endDate">The last date on which to end.</param>
  ''' <param name="errorInformation"></param>
  ''' <returns>A List(Of BasicEventInformation) containing the information about the retrieved Events.</returns>
  Friend Shared Function GetBasicInformationFromXmlFile(ByVal startDate As DateTime, _
      ByVal endDate As DateTime, _
      ByRef errorInformation As InformationMessage) As List(Of BasicEventInformation)
    Dim value As New List(Of BasicEventInformation)
    Dim filePath As String = Helper.PathInfo(PathInfoTypes.LogFile)
    Dim xml As XmlDocument = XmlUtilities.GetXmlFromFile(filePath)
    Dim events As XmlNodeList
    Dim rootElement As XmlElement

    If xml Is Nothing Then Return value

    ' Check whether the XML contains Event entries.
    If Not xml.DocumentElement.HasChildNodes Then Return value

    rootElement = xml.DocumentElement

    ' Get all entries that exist between the two dates provided.
    events = rootElement.SelectNodes("EventInformation/BaseEventDetails")

    For Each e As XmlElement In events
      Try
        Dim eventTime As XmlNode = e.SelectSingleNode("EventTimeUtc")

        If eventTime IsNot Nothing Then
          Dim eventInfo As New BasicEventInformation()

          eventInfo.EventTime = XmlConvert.ToDateTime(eventTime.InnerText, XmlDateTimeSerializationMode.Utc)

          ' Check that the event falls within the range of dates.
          If eventInfo.EventTime >= startDate AndAlso eventInfo.EventTime <= endDate Then
            Dim applicationName As XmlNode = e.SelectSingleNode("ApplicationName")
            Dim eventCode As XmlNode = e.SelectSingleNode("EventCode")
            Dim eventDetailCode As XmlNode = e.SelectSingleNode("EventDetailCode")
            Dim eventID As XmlNode = e.SelectSingleNode("EventID")
            Dim eventMessage As XmlNode = e.SelectSingleNode("EventMessage")
            Dim eventType As XmlNode = e.SelectSingleNode("EventType")

            If applicationName IsNot Nothing Then eventInfo.ApplicationName = applicationName.InnerText
            If eventCode IsNot Nothing Then eventInfo.EventCode = CInt(eventCode.InnerText)
            If eventDetailCode IsNot Nothing Then eventInfo.EventDetailCode = CInt(eventDetailCode.InnerText)
            If eventID IsNot Nothing Then eventInfo.EventID = New Guid(eventID.InnerText)
            If eventMessage IsNot Nothing Then eventInfo.EventMessage = eventMessage.InnerXml
            If eventType IsNot Nothing Then eventInfo.EventType = CType(System.Enum.Parse(GetType(EventLogTypes), eventType.InnerText), EventLogTypes)

            value.Add(eventInfo)
          End If
        End If
      Catch ex As NullReferenceException
        errorInformation = New InformationMessage(MessageTypes.ErrorMessage, _
          RSManager.GetTextResource("ViewerErrorsXmlFile").Replace("{0}", ex.Message), 0)
      Catch ex As XmlException
        errorInformation = New InformationMessage(MessageTypes.ErrorMessage, _
          RSManager.GetTextResource("ViewerErrorsXml").Replace("{0}", ex.Message), 0)
      End Try
    Next

    Return value
  End Function

  ''' <summary>
  ''' Gets the corresponding Event from the MS SQL Database.
  ''' </summary>
  ''' <param name="id">A String containing the Event ID value.</param>
  ''' <param name="errorInformation"></param>
  ''' <returns>An XmlDocument containing the information about the Event.</returns>
  Private Shared Function GetSingleEventFromMSSQLDatabase(ByVal id As String, _
      ByRef errorInformation As InformationMessage) As XmlDocument
    Dim eventsTable As DataTable = Nothing

    ' Get the event from the log.
    eventsTable = DataManager.SelectSingleEventDataFromLog(id, errorInformation)

    ' Validate that an entry was retrieved.
    If eventsTable.Rows.Count <> 0 Then
      Dim rootName As String
      Dim compressedData As String

      Dim value As XmlDocument = XmlUtilities.CreateXmlDocument(True, "")

      ' The decompressed text replaces {0} in this resource template before parsing.
      rootName = My.Resources.EventXmlRootName
      ' The compressed event is the first column of the first returned row.
      compressedData = DecompressToString(CType(eventsTable.Rows(0)(0), Byte()))

      Try
        value.LoadXml(rootName.Replace("{0}", compressedData))
      Catch ex As XmlException
        errorInformation = New InformationMessage(MessageTypes.ErrorMessage, _
          RSManager.GetTextResource("ViewerErrorsXml").Replace("{0}", ex.Message), 0)
        Return Nothing
      End Try

      Return value
    Else
      Return Nothing
    End If
  End Function

  ''' <summary>
  ''' Gets the corresponding Event from the XML Log.
  ''' </summary>
  ''' <param name="id">A String containing the Event ID value.</param>
  ''' <param name="errorInformation"></param>
  ''' <returns>An XmlDocument containing the information about the Event.</returns>
  Private Shared Function GetSingleEventFromXmlFile(ByVal id As String, _
      ByRef errorInformation As InformationMessage) As XmlDocument
    Dim filePath As String = Helper.PathInfo(PathInfoTypes.LogFile)
    Dim xml As XmlDocument = XmlUtilities.GetXmlFromFile(filePath)

    If xml Is Nothing Then Return Nothing

    Try
      Dim rootElement As XmlElement = xml.DocumentElement
      Dim eventNode As XmlNode = rootElement.SelectSingleNode(My.Resources.EventLogSingleEventXpath.Replace("{0}", id))
      If eventNode Is Nothing Then Return Nothing
      Dim eventInfo As XmlElement = DirectCast(eventNode.SelectSingleNode("CompleteEventDetails"), XmlElement)
      Dim value As XmlDocument = XmlUtilities.CreateXmlDocument(False, "")
      Dim rootName As String = My.Resources.EventXmlRootName

      ' When the event has no CompleteEventDetails element, an empty document is returned rather
      ' than Nothing.
      If eventInfo IsNot Nothing Then
        Dim base64Content As String = eventInfo.InnerText
        Dim byteArray() As Byte = Convert.FromBase64String(base64Content)
        Dim compressedData As String = DecompressToString(byteArray)

        value.LoadXml(rootName.Replace("{0}", compressedData))
      End If

      Return value
    Catch ex As XmlException
      errorInformation = New InformationMessage(MessageTypes.ErrorMessage, _
        RSManager.GetTextResource("ViewerErrorsXml").Replace("{0}", ex.Message), 0)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Gets the corresponding Event from the Cached XML Log.
  ''' </summary>
  ''' <param name="id">A String containing the Event ID value.</param>
  ''' <param name="errorInformation"></param>
  ''' <returns>An XmlDocument containing the information about the Event.</returns>
  Private Shared Function GetSingleEventFromMemory(ByVal id As String, _
    ByRef errorInformation As InformationMessage) As XmlDocument
    Dim cacheName As String = My.Resources.EventXmlMemoryCacheName
    Dim xml As XmlDocument = Nothing

    If HttpRuntime.Cache(cacheName) IsNot Nothing Then
      Try
        xml = DirectCast(HttpRuntime.Cache(cacheName), XmlDocument)
      Catch ex As XmlException
        ' Ignore cache error.
      End Try
    End If

    If xml Is Nothing Then Return Nothing

    Try
      Dim rootElement As XmlElement = xml.DocumentElement
      Dim eventNode As XmlNode = rootElement.SelectSingleNode(My.Resources.EventLogSingleEventXpath.Replace("{0}", id))
      If eventNode Is Nothing Then Return Nothing
      Dim eventInfo As XmlElement = DirectCast(eventNode.SelectSingleNode("CompleteEventDetails"), XmlElement)
      Dim value As XmlDocument = XmlUtilities.CreateXmlDocument(False, "")
      Dim rootName As String = My.Resources.EventXmlRootName

      If eventInfo IsNot Nothing Then
        Dim base64Content As String = eventInfo.InnerText
        Dim byteArray() As Byte = Convert.FromBase64String(base64Content)
        Dim compressedData As String = DecompressToString(byteArray)

        value.LoadXml(rootName.Replace("{0}", compressedData))
      End If

      Return value
    Catch ex As XmlException
      errorInformation = New InformationMessage(MessageTypes.ErrorMessage, _
        RSManager.GetTextResource("ViewerErrorsXml").Replace("{0}", ex.Message), 0)
        Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Gets the corresponding Events from the MS SQL Database.
  ''' </summary>
  ''' <param name="id">A String containing the Event ID value.</param>
  ''' <param name="errorInformation"></param>
  ''' <returns>A String containing the information about the Event.</returns>
  Private Shared Function GetSingleEventXmlFromMSSQLDatabase(ByVal id As String, _
      ByRef errorInformation As InformationMessage) As String
    Dim eventsTable As DataTable = Nothing

    ' Get the event from the log.
    eventsTable = DataManager.SelectSingleEventDataFromLog(id, errorInformation)

    ' Validate that an entry was retrieved.
    If eventsTable.Rows.Count <> 0 Then
      ' Unlike GetSingleEventFromMSSQLDatabase, this returns the decompressed text without the
      ' root template.
      Return DecompressToString(CType(eventsTable.Rows(0)(0), Byte()))
    Else
      ' A missing row gives an empty string; only a store not handled by GetSingleEventXmlFromLog
      ' gives Nothing.
      Return String.Empty
    End If
  End Function

  ''' <summary>
  ''' Gets the corresponding Event from the XML Log.
  ''' </summary>
  ''' <param name="id">A String containing the Event ID value.</param>
  ''' <param name="errorInformation"></param>
  ''' <returns>A String containing the information about the Event.</returns>
  Private Shared Function GetSingleEventXmlFromXmlFile(ByVal id As String, _
      ByRef errorInformation As InformationMessage) As String
    Dim filePath As String = Helper.PathInfo(PathInfoTypes.LogFile)
    Dim xml As XmlDocument = XmlUtilities.GetXmlFromFile(filePath)
    Dim value As String = String.Empty

    If xml Is Nothing Then Return value

    Try
      Dim rootElement As XmlElement = xml.DocumentElement
      Dim eventNode As XmlNode = rootElement.SelectSingleNode(My.Resources.EventLogSingleEventXpath.Replace("{0}", id))
      If eventNode Is Nothing Then Return value
      Dim eventElement As XmlElement = DirectCast(eventNode.SelectSingleNode("CompleteEventDetails"), XmlElement)
      
      If eventElement IsNot Nothing Then
        Dim base64Content As String = eventElement.InnerText
        Dim byteArray() As Byte = Convert.FromBase64String(base64Content)
        
        value = DecompressToString(byteArray)
      End If
    Catch ex As XmlException
      errorInformation = New InformationMessage(MessageTypes.ErrorMessage, _
        RSManager.GetTextResource("ViewerErrorsXml").Replace("{0}", ex.Message), 0)
    End Try

    Return value
  End Function

  ''' <summary>
  ''' Gets the corresponding Event from the Cached XML Log.
  ''' </summary>
  ''' <param name="id">A String containing the Event ID value.</param>
  ''' <param name="errorInformation"></param>
  ''' <returns>A String containing the information about the Event.</returns>
  Private Shared Function GetSingleEventXmlFromMemory(ByVal id As String, _
      ByRef errorInformation As InformationMessage) As String
    Dim cacheName As String = My.Resources.EventXmlMemoryCacheName
    Dim xml As XmlDocument = Nothing
    Dim value As String

    If HttpRuntime.Cache(cacheName) IsNot Nothing Then
      Try
        xml = DirectCast(HttpRuntime.Cache(cacheName), XmlDocument)
      Catch ex As XmlException
        ' Ignore cache error.
      End Try
    End If

    value = String.Empty

    If xml Is Nothing Then Return value

    Try
      Dim rootElement As XmlElement = xml.DocumentElement
      Dim eventNode As XmlNode = rootElement.SelectSingleNode(My.Resources.EventLogSingleEventXpath.Replace("{0}", id))
      If eventNode Is Nothing Then Return value
      Dim eventElement As XmlElement = DirectCast(eventNode.SelectSingleNode("CompleteEventDetails"), XmlElement)

      If eventElement IsNot Nothing Then
        Dim base64Content As String = eventElement.InnerText
        Dim byteArray() As Byte = Convert.FromBase64String(base64Content)

        value = DecompressToString(byteArray)
      End If
    Catch ex As XmlException
      errorInformation = New InformationMessage(MessageTypes.ErrorMessage, _
        RSManager.GetTextResource("ViewerErrorsXml").Replace("{0}", ex.Message), 0)
    End Try

    Return value
  End Function

  ''' <summary>
  ''' Gets the Events from the Log.
  ''' </summary>
  ''' <param name="earliestDate">The earliest date to use.</param>
  ''' <param name="errorInformation"></param>
  ''' <returns>A List(Of BasicEventInformation) instance containing the Events.</returns>
  ''' <remarks>This function will return a value of an EventList.</remarks>
  Private Function GetEventsFromLog(ByVal earliestDate As DateTime, _
      ByRef errorInformation As InformationMessage) As List(Of BasicEventInformation)
    ' Stores the original Date for the data being obtained, if it has to be inserted.
    Dim cacheName As String = My.Resources.EventListCacheName & _Filter.Store.ToString
    ' On a fresh load the upper bound is the time of this call, so the cached list covers events
    ' up to now.
    Dim inputDate As DateTime = DateTime.UtcNow
    Dim initialDate As DateTime = DateTime.UtcNow

    ' Test if Filter Store is set to None
    If _Filter.Store = LogTargets.NoAction Then Return New List(Of BasicEventInformation)
    
    ' Check whether the Events Log is already in the Cache Object.
    Dim events As EventList = DirectCast(HttpRuntime.Cache(cacheName), EventList)

    If events IsNot Nothing Then
      ' Item does exist - check that it has the correct date range.
      initialDate = events.EarliestDate

      ' Check if the earliest date requested is still present in the Cache Object, if it is not retrieve the additional data required.
      If earliestDate < initialDate Then
        ' Update items if the Log has already been Cached. Do not retrieve the initial date - reset to the original date.
        inputDate = initialDate.AddSeconds(-1)

        ' Only the missing span is read and appended: from the requested date up to one second
        ' before the cached earliest date. The one-second step is there because the XML readers
        ' include both ends of a range. For example, a cached start of 10:00:00 and a request for
        ' 09:00:00 reads 09:00:00 to 09:59:59. Events newer than the cached load are not read
        ' here, so they appear only after the cache entry expires or is cleared. The span is
        ' appended to a copy, so the cached list changes only through the Insert below.
        Dim extended As New EventList()
        extended.AddRange(events)
        events = extended
        Select Case _Filter.Store
          Case LogTargets.ToMSSQL
            events.AddRange(GetBasicInformationFromMSSQLDatabase(earliestDate, inputDate, errorInformation))
          Case LogTargets.ToFile
            events.AddRange(GetBasicInformationFromXmlFile(earliestDate, inputDate, errorInformation))
          Case LogTargets.ToMemory
            events.AddRange(GetBasicInformationFromMemory(earliestDate, inputDate, errorInformation))
        End Select

        ' Process only if an error was not encountered.
        If errorInformation Is Nothing Then
          ' EarliestDate moves back only when errorInformation is still Nothing. That holds only
          ' if callers pass Nothing in; any message already present leaves the cached list as it
          ' was.
          events.EarliestDate = earliestDate
          
          ' Reinserting resets the absolute expiry to EventViewerCacheDuration seconds from now;
          ' for example, a duration of 60 keeps the list for one minute after this call.
          HttpRuntime.Cache.Insert( _
            cacheName, _
            events, _
            Nothing, _
            DateTime.Now.AddSeconds(ViewerSettings.EventViewerCacheDuration), _
            TimeSpan.Zero _
          )
        End If
      End If
    Else
      ' Events keep the order the store returns them in; FilteredEvents sorts only when SortBy is
      ' set.
      events = New EventList()

      ' Retrieve items and add to the Cache Object if a valid timeframe has been specified.
      ' Use the current date to ensure that the latest events are retrieved.
      Select Case _Filter.Store
        Case LogTargets.ToMSSQL
          events.AddRange(GetBasicInformationFromMSSQLDatabase(earliestDate, inputDate, errorInformation))
        Case LogTargets.ToFile
          events.AddRange(GetBasicInformationFromXmlFile(earliestDate, inputDate, errorInformation))
        Case LogTargets.ToMemory
          events.AddRange(GetBasicInformationFromMemory(earliestDate, inputDate, errorInformation))
      End Select


      ' Process only if an error was not encountered.
      If errorInformation Is Nothing Then
        events.EarliestDate = earliestDate
        
        HttpRuntime.Cache.Insert( _
          cacheName, _
          events, _
          Nothing, _
          DateTime.Now.AddSeconds(ViewerSettings.EventViewerCacheDuration), _
          TimeSpan.Zero _
        )

        ' LastUpdated changes only on a full load; filling in earlier dates leaves it as it was.
        _LastUpdated = DateTime.UtcNow
      End If
    End If

    Return events
  End Function

#End Region


End Class
