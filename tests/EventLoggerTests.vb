Imports System.IO
Imports System.Xml

''' <summary>
''' EventLogger's XML file and memory stores, and EventCollection reading them back. Each test runs
''' inside an ASP.NET application domain of its own.
''' </summary>
Public Class EventLoggerTests

    ''' <summary>
    ''' Each test hands a shared method to AspNetSite.Run so the logging code runs inside its own
    ''' ASP.NET application domain; the asserts run in that method, in the site.
    ''' </summary>
    <Fact>
    Public Sub LogEventWritesFileAndMemoryNewestFirst()
        AspNetSite.Run(AddressOf InSiteLogEvent)
    End Sub

    ''' <summary>
    ''' Both stores list events newest first, so "second", logged last, comes before "first".
    ''' </summary>
    Public Shared Sub InSiteLogEvent()
        Log("first", 101, EventLogTypes.Error)
        Log("second", 102, EventLogTypes.Warning)
        Assert.Equal({"second", "first"}, Messages(LogTargets.ToFile))
        Assert.Equal({"second", "first"}, Messages(LogTargets.ToMemory))

        ' The file list is newest first, so index 1 is the older event, "first". Its EventID then
        ' loads the full event document, whose EventCode must be the 101 it was logged with.
        Dim first As BasicEventInformation = EventCollection.GetBasicInformationFromXmlFile(Date.UtcNow.AddDays(-1), Date.UtcNow, Nothing)(1)
        Dim details As XmlDocument = Collection(LogTargets.ToFile).GetSingleEventFromLog(first.EventID.ToString(), Nothing)
        Assert.Equal("101", details.SelectSingleNode("EventInformation/BaseEventDetails/EventCode").InnerText)
    End Sub

    <Fact>
    Public Sub StoresKeepOnlyMaxItems()
        ' Each pair of strings is a setting as it stands and the text that replaces it. Both
        ' maxItems values become 2, so each store asserted below holds at most two events.
        AspNetSite.Run(AddressOf InSiteMaxItems, "maxItems=""500""", "maxItems=""2""", "maxItems=""50""", "maxItems=""2""")
    End Sub

    ''' <summary>
    ''' Three events go into stores capped at two. The oldest, "a", is pushed out, which leaves "c"
    ''' then "b".
    ''' </summary>
    Public Shared Sub InSiteMaxItems()
        Log("a", 1, EventLogTypes.Information)
        Log("b", 2, EventLogTypes.Information)
        Log("c", 3, EventLogTypes.Information)
        Assert.Equal({"c", "b"}, Messages(LogTargets.ToFile))
        Assert.Equal({"c", "b"}, Messages(LogTargets.ToMemory))
    End Sub

    <Fact>
    Public Sub ConcurrentLoggingKeepsEveryEvent()
        ' Raising the cap from 50 to 100 makes room for exactly the 100 events logged below. None
        ' is dropped for space, so any lost event comes from the concurrent writes.
        AspNetSite.Run(AddressOf InSiteConcurrentLogging, "maxItems=""50""", "maxItems=""100""")
    End Sub

    Public Shared Sub InSiteConcurrentLogging()
        ' HttpContext.Current is not carried to the pool threads that Parallel.For runs on. Each
        ' iteration therefore sets the request context captured here before it logs.
        Dim context As Web.HttpContext = Web.HttpContext.Current
        Threading.Tasks.Parallel.For(0, 100, Sub(i)
                                                 Web.HttpContext.Current = context
                                                 Log("event " & i, i, EventLogTypes.Information)
                                             End Sub)
        ' The messages run from "event 0" to "event 99". A write lost in a race would bring the
        ' distinct count below 100.
        Assert.Equal(100, Messages(LogTargets.ToFile).Distinct().Count())
        Assert.Equal(100, Messages(LogTargets.ToMemory).Distinct().Count())
    End Sub

    <Fact>
    Public Sub FlushedEventsAreLoggedWithDroppedEventsWarning()
        AspNetSite.Run(AddressOf InSiteFlush)
    End Sub

    ''' <summary>
    ''' The queue stands for events held back and flushed at once. The 3 passed to LogFlushedEvents
    ''' appears in an extra warning, code 6001, that is logged with the batch.
    ''' </summary>
    Public Shared Sub InSiteFlush()
        Dim queue As New Queue(Of LogQueDetails)
        queue.Enqueue(EventLogger.ExtendedProviderDetails("queued one", 11, EventLogTypes.Information))
        queue.Enqueue(EventLogger.ExtendedProviderDetails("queued two", 12, EventLogTypes.Error))
        EventLogger.LogFlushedEvents(queue, 3)
        ' LogFlushedEvents drains the caller's queue while it logs it.
        Assert.Empty(queue)
        For Each store As LogTargets In {LogTargets.ToFile, LogTargets.ToMemory}
            Dim events As List(Of BasicEventInformation) = Collection(store).FilteredEvents(Nothing)
            ' The codes are sorted before comparing, so only the set is checked (11, 12 and the
            ' 6001 warning), not the order each store keeps.
            Assert.Equal({11, 12, 6001}, events.Select(Function(e) e.EventCode).OrderBy(Function(c) c))
            Assert.Contains("3", events.Single(Function(e) e.EventCode = 6001).EventMessage)
        Next
    End Sub

    <Fact>
    Public Sub UnlicensedRequestFromElsewhereLogsWarning4010Instead()
        AspNetSite.Run(AddressOf InSiteUnlicensed)
    End Sub

    ''' <summary>
    ''' Once RequestFromElsewhere has run, both the direct event and the flushed one are stored as
    ''' warnings, code 4010, without their text.
    ''' </summary>
    Public Shared Sub InSiteUnlicensed()
        AspNetSite.RequestFromElsewhere()
        Log("secret", 1, EventLogTypes.Error)
        Dim queue As New Queue(Of LogQueDetails)
        queue.Enqueue(EventLogger.ExtendedProviderDetails("secret too", 2, EventLogTypes.Error))
        EventLogger.LogFlushedEvents(queue)
        For Each store As LogTargets In {LogTargets.ToFile, LogTargets.ToMemory}
            Dim events As List(Of BasicEventInformation) = Collection(store).FilteredEvents(Nothing)
            ' Without a dropped count, no 6001 event is added. So the two stored events are one
            ' per logged item.
            Assert.Equal(2, events.Count)
            Assert.All(events, Sub(e)
                                   Assert.Equal(4010, e.EventCode)
                                   Assert.Equal(EventLogTypes.Warning, e.EventType)
                                   Assert.DoesNotContain("secret", e.EventMessage)
                               End Sub)
        Next
    End Sub

    <Fact>
    Public Sub MemoryStoreExpires()
        ' The expiry becomes 1. The 2.5-second sleep below must outlast it for the memory store to
        ' read back empty.
        AspNetSite.Run(AddressOf InSiteMemoryExpiry, "expiry=""-1""", "expiry=""1""")
    End Sub

    Public Shared Sub InSiteMemoryExpiry()
        Log("soon gone", 1, EventLogTypes.Information)
        Assert.Equal({"soon gone"}, Messages(LogTargets.ToMemory))
        Threading.Thread.Sleep(2500)
        ' The memory store is read directly over the last day, past any EventCollection.
        Assert.Empty(EventCollection.GetBasicInformationFromMemory(Date.UtcNow.AddDays(-1), Date.UtcNow, Nothing))
    End Sub

    <Fact>
    Public Sub CustomEventCodesLieInTheCustomRange()
        Dim data As New Specialized.NameValueCollection()
        data("RequestedUrl") = "http://localhost/missing"
        ' A CustomEvent keeps the type it is given, and its code is moved into a custom range.
        ' Here 404 becomes 100404.
        Dim warning As New CustomEvent("Not Found", "System.Web", EventLogTypes.Warning, 404, data)
        Assert.Equal(100404, warning.EventCode)
        Assert.Equal(EventLogTypes.Warning, warning.EventType)
        ' The same offset applies without a source or data: 3009 becomes 103009. The last argument
        ' is kept as the detail code.
        Dim notice As New CustomEvent("key missing", Nothing, EventLogTypes.Information, 3009, 7)
        Assert.Equal(103009, notice.EventCode)
        Assert.Equal(7, notice.EventDetailCode)
    End Sub

    <Fact>
    Public Sub CorruptLogFileIsBackedUpAndLogStartsAgain()
        AspNetSite.Run(AddressOf InSiteCorruptFile)
    End Sub

    Public Shared Sub InSiteCorruptFile()
        Dim logFile As New FileInfo(Helper.PathInfo(PathInfoTypes.LogFile))
        ' This writes an unclosed XML document where the log file lives. The next write cannot
        ' parse it.
        File.WriteAllText(logFile.FullName, "<EventLog><not closed")
        Log("after", 5, EventLogTypes.Error)
        ' The logger starts a new file that holds only the new event. It copies the broken one
        ' beside it under a name matching EventLog_old_*.xml, and the copy still holds the broken
        ' text.
        Assert.Equal({"after"}, Messages(LogTargets.ToFile))
        Dim backup As String = Assert.Single(logFile.Directory.GetFiles("EventLog_old_*.xml")).FullName
        Assert.Contains("<not closed", File.ReadAllText(backup))
    End Sub

    <Fact>
    Public Sub EventCollectionFiltersAndSorts()
        ' The cache duration rises from 0 to 300. The collection below then works from a cached
        ' list, which is why ClearFromCache is called later.
        AspNetSite.Run(AddressOf InSiteFilterAndSort, "cacheDuration=""0""", "cacheDuration=""300""")
    End Sub

    Public Shared Sub InSiteFilterAndSort()
        ' The codes are logged out of order (7 warning, 5 error, 6 information), so sorting by
        ' code differs from the newest-first order the store keeps.
        Log("disk slow", 7, EventLogTypes.Warning)
        Log("disk full", 5, EventLogTypes.Error)
        Log("user login", 6, EventLogTypes.Information)
        Dim filter As New EventFilter()
        filter.Store = LogTargets.ToMemory
        filter.SearchString = "disk"
        filter.TextOption = TextFilterOptions.EventMessage
        filter.TextIsMatch = True
        filter.SortBy = EventSortOption.SortByEventCode
        filter.SortAscending = True
        Dim events As New EventCollection(filter)
        ' Only messages containing "disk" pass. Ascending by code puts 5, "disk full", before 7,
        ' "disk slow".
        Assert.Equal({"disk full", "disk slow"}, events.FilteredEvents(Nothing).Select(Function(e) e.EventMessage))

        ' The filter object is shared with the collection, so changing it changes the next
        ' FilteredEvents call. Turning Errors off removes the code 5 error.
        filter.Errors = False
        Assert.Equal({"disk slow"}, events.FilteredEvents(Nothing).Select(Function(e) e.EventMessage))

        filter.Errors = True
        filter.IsRegex = True
        filter.TextIsMatch = False
        filter.SearchString = "^disk"
        filter.SortAscending = False
        ' With TextIsMatch False, the regex ^disk now excludes the events it matches. Only "user
        ' login" is left.
        Assert.Equal({"user login"}, events.FilteredEvents(Nothing).Select(Function(e) e.EventMessage))
        filter.TextIsMatch = True
        ' Matching again with SortAscending False gives descending codes: 7 before 5.
        Assert.Equal({"disk slow", "disk full"}, events.FilteredEvents(Nothing).Select(Function(e) e.EventMessage))

        ' A lower bound a minute in the future leaves nothing in range.
        filter.EarliestDate = Date.UtcNow.AddMinutes(1)
        Assert.Empty(events.FilteredEvents(Nothing))

        ' The cached list is extended to an earlier date once, even when a message is already set.
        Threading.Thread.Sleep(1100)
        ' After the sleep of over a second, all three events lie before the date set on the next
        ' line. Clearing the cache makes the collection read that range afresh.
        events.ClearFromCache()
        filter.EarliestDate = Date.UtcNow
        Assert.Empty(events.FilteredEvents(Nothing))
        filter.EarliestDate = Date.UtcNow.AddDays(-1)
        ' Going back a day returns the two "disk" events matched by ^disk. This happens even
        ' though an InformationMessage is passed in already set.
        Assert.Equal(2, events.FilteredEvents(New InformationMessage(MessageTypes.InformationMessage, "shown before", 0)).Count)
        Assert.Equal(2, events.FilteredEvents(Nothing).Count)
    End Sub

    <Fact>
    Public Sub LogFiltersAndProfilesComeFromSettings()
        ' The filters are turned on, and their default action changes from LogEvents to NoAction.
        AspNetSite.Run(AddressOf InSiteSettings, "<LogFilters enabled=""false"" defaultAction=""LogEvents"">", "<LogFilters enabled=""true"" defaultAction=""NoAction"">")
    End Sub

    Public Shared Sub InSiteSettings()
        Assert.Equal(LogFiltersDefaultActions.NoAction, LogSettings.Filters.DefaultAction)
        ' As configured, the filters match /favicon.ico only in lower case, yet /ROBOTS.TXT in
        ' upper case. The dot of robots.txt must be a real dot.
        Assert.True(LogSettings.Filters.IsMatch(Xml("<e><u>/favicon.ico</u></e>")))
        Assert.False(LogSettings.Filters.IsMatch(Xml("<e><u>/Favicon.ico</u></e>")))
        Assert.True(LogSettings.Filters.IsMatch(Xml("<e><u>/ROBOTS.TXT</u></e>")))
        Assert.False(LogSettings.Filters.IsMatch(Xml("<e><u>/robotsXtxt</u></e>")))

        ' Single throws unless exactly one log profile exists for the type.
        Dim profile = Function(type As EventLogTypes) LogSettings.LogProfiles.Single(Function(p) p.EventType = type).DetailLevel
        Assert.Equal(EventLogDetail.BaseEventDetails, profile(EventLogTypes.Information))
        Assert.Equal(CType(255, EventLogDetail), profile(EventLogTypes.Error))
    End Sub

#Region " Helpers "

    Private Shared Sub Log(ByVal message As String, ByVal code As Integer, ByVal type As EventLogTypes)
        ' Every event is built by ExtendedProviderDetails from a message, code and type before
        ' LogEvent stores it.
        EventLogger.LogEvent(EventLogger.ExtendedProviderDetails(message, code, type))
    End Sub

    Private Shared Function Collection(ByVal store As LogTargets) As EventCollection
        Dim filter As New EventFilter()
        filter.Store = store
        ' SortBy None keeps the order the store holds. Messages and the newest-first asserts rely
        ' on that.
        filter.SortBy = EventSortOption.None
        Return New EventCollection(filter)
    End Function

    ''' <summary>
    ''' The messages of a store's events in the order the store holds them.
    ''' </summary>
    Private Shared Function Messages(ByVal store As LogTargets) As String()
        ' Passing Nothing as the InformationMessage leaves the collection no message to report
        ' through.
        Return Collection(store).FilteredEvents(Nothing).Select(Function(e) e.EventMessage).ToArray()
    End Function

    Private Shared Function Xml(ByVal text As String) As XmlDocument
        Dim doc As New XmlDocument()
        ' LoadXml throws on malformed text, so a bad snippet fails the test here.
        doc.LoadXml(text)
        Return doc
    End Function

#End Region

End Class
