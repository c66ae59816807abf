Imports System.Data
Imports System.Web
Imports System.Web.Hosting

''' <summary>
''' The SQL Server store through DataManager, on the stand-in of stubs/.
''' </summary>
Public Class SqlStoreTests

    <Fact>
    Public Sub LoggerWritesAndCollectionReadsTheSqlStore()
        Using server As New SqlStandIn()
            ' SiteSettings turns the SQL Server target on and points its connection at the
            ' SqlStandIn port. The Using block stops that server after the site run ends.
            AspNetSite.Run(AddressOf InSiteWriteAndRead, server.SiteSettings())
        End Using
    End Sub

    ''' <summary>
    ''' MailTests.InSiteSend logs code 5, then a flushed batch of 11 and 12. Ascending by code, this
    ''' gives "disk full", "queued one", "queued two".
    ''' </summary>
    Public Shared Sub InSiteWriteAndRead()
        ' The same event and flushed batch as the e-mail test.
        MailTests.InSiteSend()

        Dim filter As New EventFilter()
        filter.Store = LogTargets.ToMSSQL
        filter.SortBy = EventSortOption.SortByEventCode
        filter.SortAscending = True
        Dim events As New EventCollection(filter)
        Dim errorInformation As InformationMessage = Nothing
        Dim logged As List(Of BasicEventInformation) = events.FilteredEvents(errorInformation)
        ' FilteredEvents sets errorInformation only when reading fails, so Nothing here means the
        ' SQL read succeeded.
        Assert.Null(errorInformation)
        Assert.Equal({"disk full", "queued one", "queued two"}, logged.Select(Function(e) e.EventMessage))
        Assert.Equal(EventLogTypes.Error, logged(0).EventType)
        ' The row's EventID loads the full event document from the same store. Its EventCode must
        ' be the 5 of "disk full".
        Dim details = events.GetSingleEventFromLog(logged(0).EventID.ToString(), errorInformation)
        Assert.Equal("5", details.SelectSingleNode("EventInformation/BaseEventDetails/EventCode").InnerText)
    End Sub

    <Fact>
    Public Sub DeleteAndClearRemoveTheRows()
        Using server As New SqlStandIn()
            AspNetSite.Run(AddressOf InSiteDeleteAndClear, server.SiteSettings())
        End Using
    End Sub

    Public Shared Sub InSiteDeleteAndClear()
        ' The four events share code and type, so only their messages tell them apart.
        For Each message As String In {"keep", "delete me", "clear me", "clear me"}
            EventLogger.LogEvent(EventLogger.ExtendedProviderDetails(message, 1, EventLogTypes.Warning))
        Next
        Dim filter As New EventFilter()
        filter.Store = LogTargets.ToMSSQL
        Dim events As New EventCollection(filter)
        Dim errorInformation As InformationMessage = Nothing
        ' Single also fails if more than one "delete me" row comes back.
        Dim target As BasicEventInformation = events.FilteredEvents(errorInformation).Single(Function(e) e.EventMessage = "delete me")
        ' The return value is the number of rows removed: exactly one.
        Assert.Equal(1, events.DeleteSingleEventFromLog(target.EventID.ToString(), True, errorInformation))
        filter.SearchString = "clear me"
        filter.TextOption = TextFilterOptions.EventMessage
        filter.TextIsMatch = True
        ' The collection holds this filter object, so the clear applies the search text set just
        ' above. It removes both "clear me" rows and no others.
        Assert.Equal(2, events.ClearEventsFromLog(TrustLevels.High, errorInformation))
        Assert.Null(errorInformation)

        Dim rows As New DataTable()
        ' DataManager is queried directly over two days around now, so the check does not depend
        ' on the collection or its cache.
        DataManager.SelectEventsFromLog(Date.UtcNow.AddDays(-1), Date.UtcNow.AddDays(1), rows, errorInformation)
        Assert.Equal({"keep"}, rows.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("EventMessage"))))
        ' A deleted ID gives an empty table rather than an error.
        Assert.Equal(0, DataManager.SelectSingleEventDataFromLog(target.EventID.ToString(), errorInformation).Rows.Count)
    End Sub

    <Fact>
    Public Sub StandInDownShowsErrorBarAndLogsError3005()
        ' Nothing listens on the port the SQL target is pointed at. The viewer is set to open on
        ' the SQL store, so its page must show the failure.
        AspNetSite.Run(AddressOf InSiteStandInDown, "<Target type=""ToMSSQL"" enabled=""false""", "<Target type=""ToMSSQL"" enabled=""true""",
                       "127.0.0.1,14330", "127.0.0.1," & MailServer.FreePort(), "<DefaultLogTargetView value=""ToFile""", "<DefaultLogTargetView value=""ToMSSQL""")
    End Sub

    Public Shared Sub InSiteStandInDown()
        EventLogger.LogEvent(EventLogger.ExtendedProviderDetails("disk full", 5, EventLogTypes.Error))
        Dim logged = EventCollection.GetBasicInformationFromMemory(Date.UtcNow.AddMinutes(-1), Date.UtcNow, Nothing)
        Assert.Contains(logged, Function(e) e.EventMessage = "disk full")
        ' A failed SQL write is recorded in the memory store as code 3005, with the SQL Server
        ' error text. The event itself is still stored there.
        Assert.Contains(logged, Function(e) e.EventCode = 3005 AndAlso e.EventMessage.StartsWith("SQL Server error: "))

        Dim page As New IO.StringWriter()
        ' The page is written into a StringWriter through SimpleWorkerRequest. Flush pushes the
        ' buffered output into it before the asserts.
        HttpContext.Current = New HttpContext(New SimpleWorkerRequest("spotafault.axd", String.Empty, page))
        Call New EventViewer().ProcessRequest(HttpContext.Current)
        HttpContext.Current.Response.Flush()
        Assert.Contains("class=""error_message""", page.ToString())
        Assert.Contains("SQL Server error: ", page.ToString())
    End Sub

End Class
