Imports System.Globalization
Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Xml

''' <summary>
''' The event viewer over HTTP, on the example site that the README's start command runs.
''' </summary>
Public Class ViewerTests
    Implements IClassFixture(Of ExampleSite)

    ''' <summary>
    ''' IClassFixture gives every test in this class the same ExampleSite instance. Events one test
    ''' deletes are gone for the others, so the deleting tests use events seeded only for that
    ''' purpose.
    ''' </summary>
    Private ReadOnly _Site As ExampleSite

    Public Sub New(ByVal site As ExampleSite)
        _Site = site
    End Sub

    <Fact>
    Public Sub ListPagesThroughTheEvents()
        ' The first page shows 25 events and offers page 2 through a pageIndex field.
        Dim first As String = Body(_Site.Get(String.Empty))
        Assert.Matches("Events 1 to 25 of \d+", first)
        Assert.Contains("name=""pageIndex"" value=""2""", first)
        Assert.Contains("error_itemheader", first)
        ' The back-reference \1 requires the last number on page 2 to equal the total, so page 2
        ' is the last page.
        Assert.Matches("Events 26 to (\d+) of \1", Body(_Site.Post(Nothing, "pageIndex", "2")))
    End Sub

    <Fact>
    Public Sub FilterPanelNarrowsAndSortsTheList()
        Dim page As String = Body(_Site.Post(Nothing, "filterDisplay", "Show", "logStores", "ToFile", "itemCount", "10",
                                             "error", "on", "warning", "on", "startDate", Today(-1), "endDate", Today(0),
                                             "filterTypes", "5", "filterMatch", "1", "filterText", "event 1",
                                             "sortTypes", "3", "sortAscending", "on"))
        ' event 1 and 10 to 19, less the Information ones (codes 3n + 2).
        Assert.Equal({1, 10, 12, 13, 15, 16, 18, 19}, Codes(page))
        ' The filter panel stays open because the post carried filterDisplay.
        Assert.Contains("id=""filterContainer""", page)

        page = Body(_Site.Post(Nothing, "filterDisplay", "Show", "info", "on", "startDate", Today(-1), "endDate", Today(0),
                               "filterTypes", "5", "filterMatch", "0", "filterText", "^event (\d|1\d)$", "isRegex", "on",
                               "sortTypes", "3"))
        ' Only Information events pass, and filterMatch 0 excludes the regex matches, codes 1 to
        ' 19. Of 20 to 28 that leaves 20, 23 and 26 (i Mod 3 = 2). Without sortAscending they come
        ' in descending order.
        Assert.Equal({26, 23, 20}, Codes(page))

        ' Without a match choice, the text search matches, as Settings.xml's TextFilter isMatch says.
        page = Body(_Site.Post(Nothing, "filterDisplay", "Show", "error", "on", "warning", "on", "info", "on",
                               "startDate", Today(-1), "endDate", Today(0), "filterText", "event 2"))
        ' "event 2" matches "event 2" and "event 20" to "event 28": ten events in all.
        Assert.Matches("Events 1 to 10 of 10", page)

        ' An item count below one is not taken.
        Assert.Matches("Events 1 to 25 of", Body(_Site.Post(Nothing, "filterDisplay", "Show", "itemCount", "0", "error", "on", "warning", "on", "info", "on",
                                                           "startDate", Today(-1), "endDate", Today(0))))
    End Sub

    <Fact>
    Public Sub InvalidDateShowsErrorBar()
        ' The bad value is echoed back in the error bar's text.
        Dim page As String = Body(_Site.Post(Nothing, "filterDisplay", "Show", "startDate", "not-a-date", "endDate", Today(0)))
        Assert.Contains("class=""error_message""", page)
        Assert.Contains("not-a-date is not a valid date.", page)
    End Sub

    <Fact>
    Public Sub FilterStateIsKeptInCookieOrSettingsValueAndReset()
        Dim response As HttpResponseMessage = _Site.Post(Nothing, "filterDisplay", "Show", "itemCount", "10",
                                                         "error", "on", "warning", "on", "info", "on", "startDate", Today(-1), "endDate", Today(0))
        Dim cookie As String = FilterCookie(response)
        Dim page As String = Body(response)
        ' All three of Error, Warning and Information are ticked, so the three Heartbeat events
        ' are left out. That gives 28, even after the deleting tests remove Heartbeat events.
        Assert.Matches("Events 1 to 10 of 28", page)
        ' Sending back the filter cookie alone reproduces the same filtered list with ten per
        ' page.
        Assert.Matches("Events 1 to 10 of 28", Body(_Site.Get(String.Empty, cookie)))

        ' A browser without cookies carries the state in the settingsValue field.
        Dim state As String = SettingsValue(page)
        ' The hidden field's state plus pageIndex 2 gives the second page of ten, with no cookie
        ' sent.
        Assert.Matches("Events 11 to 20 of 28", Body(_Site.Post(Nothing, "settingsValue", state, "pageIndex", "2")))

        Dim reset As String = Body(_Site.Post(cookie, "filterReset", "Reset"))
        ' The reset restores the default page size of 25, shown as the selected option.
        Assert.Contains("<option value=""25"" selected=""selected"">", reset)
        Assert.Matches("Events 1 to 25 of", reset)

        ' A search text with a comma is kept; a damaged cookie gives the default filter.
        Dim comma As String = FilterCookie(_Site.Post(Nothing, "filterDisplay", "Show", "error", "on", "startDate", Today(-1), "endDate", Today(0),
                                                      "filterTypes", "5", "filterMatch", "1", "filterText", "event 1, or"))
        ' No event text contains "event 1, or". The empty list shows the whole text, comma
        ' included, survived the cookie round trip.
        Assert.Contains("There are no events to show.", Body(_Site.Get(String.Empty, comma)))
        Assert.Matches("Events 1 to 25 of", Body(_Site.Get(String.Empty, "not*base64")))
    End Sub

    <Fact>
    Public Sub ConcurrentViewersKeepTheirOwnFilters()
        Dim errors As String = FilterCookie(_Site.Post(Nothing, "filterDisplay", "Show", "error", "on", "startDate", Today(-1), "endDate", Today(0)))
        Dim warnings As String = FilterCookie(_Site.Post(Nothing, "filterDisplay", "Show", "warning", "on", "startDate", Today(-1), "endDate", Today(0)))
        Threading.Tasks.Parallel.For(0, 60, Sub(i)
                                                Dim page As String = Body(_Site.Get(String.Empty, If(i Mod 2 = 0, errors, warnings)))
                                                ' Each request sends one of two cookies. A filter
                                                ' leaking between concurrent requests would show the
                                                ' other type's item header.
                                                Assert.DoesNotContain(If(i Mod 2 = 0, "warning_itemheader", "error_itemheader"), page)
                                            End Sub)
    End Sub

    <Fact>
    Public Sub FilterPanelShowsAndHides()
        Dim response As HttpResponseMessage = _Site.Post(Nothing, "filterView", String.Empty)
        Assert.Contains("id=""filterContainer""", Body(response))
        ' The first post opens the panel, and the cookie records that. Posting filterView again
        ' with that cookie closes it.
        Dim cookie As String = FilterCookie(response)
        Assert.DoesNotContain("id=""filterContainer""", Body(_Site.Post(cookie, "filterView", String.Empty)))
    End Sub

    <Fact>
    Public Sub DetailsByPostAndByQuery()
        Dim id As String = _Site.IdOf("event 5")
        ' The same details page must come from an itemDetails post and from the t query. "event 5"
        ' is Information because 5 Mod 3 = 2 in the seeding.
        For Each page As String In {Body(_Site.Post(Nothing, "itemDetails", id)), Body(_Site.Get("?t=" & id))}
            Assert.Contains("SpotAFault: Information 5, detail code 0, event " & id, page)
            Assert.Contains(">BaseEventDetails<", page)
        Next
        Dim invalid As String = Body(_Site.Get("?t=not-an-id"))
        Assert.Contains("class=""error_message""", invalid)
        ' An ID that does not parse gives the error bar instead of an empty page.
        Assert.Contains("The event ID is not valid.", invalid)
    End Sub

    <Fact>
    Public Sub AjaxViewReturnsTheEventAsXml()
        Dim id As String = _Site.IdOf("event 7")
        Dim details As XmlDocument = Xml(_Site.Get("?a=" & id))
        Assert.Equal("details", details.DocumentElement.GetAttribute("type"))
        Assert.Equal("event 7", details.SelectSingleNode("EventInformation/BaseEventDetails/EventMessage").InnerText)
        ' An ID that parses but matches no event is answered with an XML document whose type
        ' attribute is error.
        Assert.Equal("error", Xml(_Site.Get("?a=" & Guid.NewGuid().ToString())).DocumentElement.GetAttribute("type"))
    End Sub

    <Fact>
    Public Sub ExportsOneEventAndTheList()
        Dim id As String = _Site.IdOf("event 8")
        For Each response As HttpResponseMessage In {_Site.Post(Nothing, "itemExport", id), _Site.Get("?id=" & id)}
            ' A single event is exported as a download named after its ID, whether asked for by
            ' post or by the id query.
            Assert.Equal("event_" & id & ".xml", response.Content.Headers.ContentDisposition.FileName)
            Assert.Equal(id, Xml(response).SelectSingleNode("EventInformation/BaseEventDetails/EventID").InnerText)
        Next
        For Each response As HttpResponseMessage In {_Site.Post(Nothing, "listExportItems", "true"), _Site.Get("?x=true")}
            Dim list As XmlDocument = Xml(response)
            ' The items attribute of an exported list must equal the number of events it holds.
            Assert.Equal(list.DocumentElement.GetAttribute("items"), CStr(list.SelectNodes("ExportedLog/EventInformation/BaseEventDetails").Count))
            Assert.NotNull(list.SelectSingleNode("ExportedLog/EventInformation/BaseEventDetails[EventMessage='event 8']"))
        Next
    End Sub

    <Fact>
    Public Sub DeletesOneEventAndClearsTheFilteredList()
        Dim id As String = _Site.IdOf("delete me")
        Assert.Contains("1 event was deleted from the XML file.", Body(_Site.Post(Nothing, "itemDelete", id)))
        ' After deletion, the XML view of the same ID reports an error.
        Assert.Equal("error", Xml(_Site.Get("?a=" & id)).DocumentElement.GetAttribute("type"))

        Dim filtered As String = Body(_Site.Post(Nothing, "filterDisplay", "Show", "heartbeat", "on", "startDate", Today(-1), "endDate", Today(0),
                                                 "filterTypes", "1", "filterMatch", "1", "filterText", "clear me"))
        Dim state As String = SettingsValue(filtered)
        ' Posting the saved state with listClearItems clears the list that the state filters: the
        ' two Heartbeat "clear me" events.
        Assert.Contains("2 events were deleted from the XML file.", Body(_Site.Post(Nothing, "settingsValue", state, "listClearItems", "true")))
        Assert.Contains("There are no events to show.", Body(_Site.Post(Nothing, "settingsValue", state)))
    End Sub

    <Fact>
    Public Sub SqlStoreListsShowsExportsAndDeletes()
        Dim filter() As String = {"filterDisplay", "Show", "logStores", "ToMSSQL", "error", "on", "warning", "on", "info", "on",
                                  "startDate", Today(-1), "endDate", Today(0), "filterTypes", "5", "filterMatch", "1", "filterText", "sql ",
                                  "sortTypes", "3", "sortAscending", "on"}
        Dim page As String = Body(_Site.Post(Nothing, filter))
        ' The search text "sql " with its trailing space matches all seven seeded SQL rows, 101 to
        ' 107, ascending.
        Assert.Equal({101, 102, 103, 104, 105, 106, 107}, Codes(page))
        Dim state As String = SettingsValue(page)
        Dim list As XmlDocument = Xml(_Site.Post(Nothing, "settingsValue", state, "listExportItems", "true"))
        Assert.Equal("7", list.DocumentElement.GetAttribute("items"))
        ' The IDs are taken from the exported list, because IdOf only reads the seeded XML log.
        Dim id = Function(message As String) list.SelectSingleNode("ExportedLog/EventInformation/BaseEventDetails[EventMessage='" & message & "']/EventID").InnerText

        ' "sql 1" was seeded as an Error, so its details heading reads Error 101.
        Assert.Contains("SpotAFault: Error 101, detail code 0, event " & id("sql 1"), Body(_Site.Post(Nothing, "settingsValue", state, "itemDetails", id("sql 1"))))
        Assert.Equal(id("sql 2"), Xml(_Site.Post(Nothing, "settingsValue", state, "itemExport", id("sql 2"))).SelectSingleNode("EventInformation/BaseEventDetails/EventID").InnerText)

        Assert.Contains("1 event was deleted from the SQL Server.", Body(_Site.Post(Nothing, "settingsValue", state, "itemDelete", id("sql delete me"))))
        ' The filter array is edited in place so its search text becomes "sql clear me". The state
        ' of this second search then clears rows 106 and 107.
        filter(Array.IndexOf(filter, "sql ")) = "sql clear me"
        Dim clearing As String = SettingsValue(Body(_Site.Post(Nothing, filter)))
        Assert.Contains("2 events were deleted from the SQL Server.", Body(_Site.Post(Nothing, "settingsValue", clearing, "listClearItems", "true")))
        ' The first state still lists the remaining SQL rows: 101 to 104.
        Assert.Equal({101, 102, 103, 104}, Codes(Body(_Site.Post(Nothing, "settingsValue", state))))
    End Sub

    <Fact>
    Public Sub RssFeedHasTheAskedNumberOfItems()
        Dim feed As XmlDocument = Xml(_Site.Get("?rss=true&items=3"))
        Assert.Equal(3, feed.SelectNodes("rss/channel/item").Count)
        ' Each RSS item links to the details view of its event through the t query.
        Assert.StartsWith("http://127.0.0.1:8190/spotafault.axd?t=", feed.SelectSingleNode("rss/channel/item/link").InnerText)
    End Sub

    <Fact>
    Public Sub UnlicensedViewerElsewhereIsRefused()
        ' The IP-range access check is turned on with a range the request does not come from.
        AspNetSite.Run(AddressOf InSiteViewerElsewhere, "<Access enabled=""false"" type=""IpRange""", "<Access enabled=""true"" type=""IpRange""",
                       "198.51.100.1-198.51.100.254", "203.0.113.1-203.0.113.254")
    End Sub

    Public Shared Sub InSiteViewerElsewhere()
        AspNetSite.RequestFromElsewhere()
        Try
            Call New EventViewer().ProcessRequest(HttpContext.Current)
        Catch ex As Threading.ThreadAbortException
            ' ProcessRequest may end the response with a ThreadAbortException. ResetAbort lets the
            ' test go on to check the status code.
            Threading.Thread.ResetAbort()
        End Try
        ' A refused viewer answers 401 rather than showing the page.
        Assert.Equal(401, HttpContext.Current.Response.StatusCode)
    End Sub

#Region " Helpers "

    Private Shared Function Body(ByVal response As HttpResponseMessage) As String
        ' Every page read through Body must have returned 200 first.
        Assert.Equal(HttpStatusCode.OK, response.StatusCode)
        Return response.Content.ReadAsStringAsync().Result
    End Function

    Private Shared Function Xml(ByVal response As HttpResponseMessage) As XmlDocument
        Dim doc As New XmlDocument()
        doc.LoadXml(Body(response))
        Return doc
    End Function

    Private Shared Function FilterCookie(ByVal response As HttpResponseMessage) As String
        ' GetValues throws if the response sets no cookie. The value is taken up to the first
        ' semicolon.
        Return Regex.Match(String.Join(";", response.Headers.GetValues("Set-Cookie")), "SpotAFaultFilter=([^;]+)").Groups(1).Value
    End Function

    ''' <summary>
    ''' The filter state that a page carries for a browser without cookies.
    ''' </summary>
    Private Shared Function SettingsValue(ByVal page As String) As String
        ' The value sits HTML-encoded in a hidden input, so it is decoded before being posted
        ' back.
        Return HttpUtility.HtmlDecode(Regex.Match(page, "name=""settingsValue"" type=""hidden"" value=""([^""]+)""").Groups(1).Value)
    End Function

    ''' <summary>
    ''' The event codes of the listed events, in page order.
    ''' </summary>
    Private Shared Function Codes(ByVal page As String) As Integer()
        ' Each listed event has a heading such as "SpotAFault: Error 101, detail code 0". The
        ' number after the type word is its code.
        Return Regex.Matches(page, "SpotAFault: \w+ (\d+), detail code").Cast(Of Match)().Select(Function(m) CInt(m.Groups(1).Value)).ToArray()
    End Function

    Private Shared Function Today(ByVal days As Integer) As String
        ' Dates use the en-US short form, month before day, matching what the viewer's date fields
        ' are fed here.
        Return Date.Now.AddDays(days).ToString("d", CultureInfo.GetCultureInfo("en-US"))
    End Function

#End Region

End Class
