Option Explicit On
Imports System.Xml
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.Caching
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.HttpUtility
Imports System.Configuration
Imports System.IO.Compression
Imports System.Collections.Specialized

''' <summary>
''' Serves the log viewer as an ASP.NET handler. ProcessRequest authenticates the viewer and builds
''' an EventFilter from the cookie, or from a hidden form field when cookies are absent. It then
''' applies posted or query-string commands and loads the event collection for the filter's store.
''' Depending on _PageViewType, it writes an HTML page, an XML export, an Ajax XML answer or an RSS
''' feed. The instance fields carry one request's state between these steps, so the private render
''' methods depend on ProcessRequest having set them first.
''' </summary>
Public NotInheritable Class EventViewer : Implements System.Web.IHttpHandler

#Region "Private declarations"

    ''' <summary>
    ''' The current request's filter. CreateFilter makes it from the cookie or from
    ''' ViewerSettings.DefaultFilter, and ProcessRequest may replace it from the hidden
    ''' settingsValue field. SetPropertyValues edits it from the form, and SetFilterCookie writes
    ''' its ToString() form back so CreateFilter can rebuild it on the next request.
    ''' </summary>
    Private _Filter As EventFilter
    ''' <summary>
    ''' Set by LoadEventCollection, which ProcessRequest calls after commands are applied.
    ''' RenderPageHead and the detail and export paths read it, so they must run after that call.
    ''' SetPropertyValues runs earlier and therefore tests it for Nothing before clearing the cache.
    ''' </summary>
    Private _EventCollection As EventCollection
    ''' <summary>
    ''' The viewer returned by CurrentLogViewer at the start of ProcessRequest. Its TrustLevel
    ''' decides which commands are honoured and which buttons, scripts and links are rendered. Its
    ''' UserType decides whether the request is refused and whether a token is carried in forms and
    ''' RSS links.
    ''' </summary>
    Private _CurrentViewer As ViewerAccess
    ''' <summary>
    ''' True when a POST arrives without the filter cookie. RenderDocumentStart then writes the
    ''' filter string into a hidden settingsValue field, so the next post can rebuild the filter
    ''' from the form instead of the cookie.
    ''' </summary>
    Private _IsCookieLess As Boolean = False
    ''' <summary>
    ''' The events that pass the current filter, assigned by ProcessRequest in each branch that
    ''' needs them before output. RenderDocumentStart, RenderPageHead, RenderEventLogItems,
    ''' RenderDocumentEnd and ExportEventLog read its Count or items, so it is Nothing until that
    ''' assignment.
    ''' </summary>
    Private _ViewCollection As List(Of BasicEventInformation)
    ''' <summary>
    ''' The output chosen for this request. It starts as the list view, and the export, single-item
    ''' export and Ajax commands switch it. Each non-HTML branch of the dispatch sets it back to
    ''' EventListView, and the HTML renderers test it when deciding on the form, scripts and menu
    ''' buttons.
    ''' </summary>
    Private _PageViewType As ViewerPageTypes = ViewerPageTypes.EventListView
    ''' <summary>
    ''' Local time at the start of ProcessRequest. The footer and the Ajax processTime attribute
    ''' subtract it from Now and round up to whole milliseconds.
    ''' </summary>
    Private _StartProcessPage As Date
    Friend ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            ' The fields above hold one request's state, so each request needs its own handler.
            Return False
        End Get
    End Property

#End Region

#Region "Private methods"

    ''' <summary>
    ''' Writes one RSS item for an event and returns the same writer. The title comes from a
    ''' resource whose {0} and {1} take the application name and event type. The link is written
    ''' only when url is non-empty, which GetRssFeed arranges only for viewers above Low trust, and
    ''' it consists of url followed by the event ID.
    ''' </summary>
    Private Shared Function AddRssItem(ByVal xWriter As System.Xml.XmlTextWriter, ByVal item As BasicEventInformation, ByVal url As String) As XmlTextWriter
        xWriter.WriteStartElement("item")
        xWriter.WriteElementString("author", item.ApplicationName)
        xWriter.WriteElementString("title", RSManager.GetTextResource("ViewerRssItemTitle").Replace("{0}", item.ApplicationName).Replace("{1}", item.EventType.ToString))
        If url <> String.Empty Then
            xWriter.WriteElementString("link", url & item.EventID.ToString)
        End If
        xWriter.WriteElementString("description", item.EventMessage)
        ' The "r" pattern is RFC 1123, the date form RSS uses. It formats the value as given and
        ' appends GMT without converting it, so EventTime is written exactly as stored.
        xWriter.WriteElementString("pubDate", item.EventTime.ToString("r", LogSettings.DefaultCulture))
        ' Stamped per item with the current UTC time at the moment of writing, so every item in
        ' one feed carries nearly the same value.
        xWriter.WriteElementString("lastBuildDate", Date.UtcNow.ToString("r", LogSettings.DefaultCulture))
        xWriter.WriteEndElement()
        Return xWriter
    End Function

    ''' <summary>
    ''' Sends a ready-made XML string as the whole response. XmlResponseStream clears anything
    ''' already buffered and may hand back a gzip wrapper. Disposing the StreamWriter closes that
    ''' stream, which is what writes the compressed trailer.
    ''' </summary>
    Private Shared Sub AjaxResponse(ByVal context As HttpContext, ByVal Output As String)
        ' An empty file name means no Content-Disposition header, so the body is delivered inline
        ' rather than as a download.
        Using TextOut As TextWriter = New StreamWriter(XmlResponseStream(context, String.Empty, "text/xml"))
            TextOut.Write(Output)
            TextOut.Flush()
            TextOut.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Installs a compression filter on the response for the HTML page. It must run before any page
    ''' output is written, because only bytes written after Response.Filter is replaced pass through
    ''' the compressor. ProcessRequest calls it just before creating the HtmlTextWriter.
    ''' </summary>
    Private Shared Sub CompressOutput()
        Dim response As HttpResponse = HttpContext.Current.Response
        Dim lAcceptEncoding As String

        If GZipIsSupported() Then
            lAcceptEncoding = HttpContext.Current.Request.Headers("Accept-Encoding")
            ' Deflate wins whenever it appears anywhere in the header: "gzip, deflate" gives
            ' deflate, and "gzip" alone gives gzip. The test is a plain substring match, so
            ' quality values in the header are not considered.
            If lAcceptEncoding.Contains("deflate") Then
                response.Filter = New DeflateStream(response.Filter, System.IO.Compression.CompressionMode.Compress)
                response.AppendHeader("Content-Encoding", "deflate")
            Else
                response.Filter = New GZipStream(response.Filter, System.IO.Compression.CompressionMode.Compress)
                response.AppendHeader("Content-Encoding", "gzip")
            End If
        End If
        ' Ensure proxies do not serve encoding preferences incorrectly
        response.AppendHeader("Vary", "Accept-Encoding")
    End Sub

    ''' <summary>
    ''' Writes an RSS 2.0 feed straight to the response and nothing else; ProcessRequest exits right
    ''' after it. Events come from ViewerSettings.DefaultFilter, not from the viewer's own filter or
    ''' cookie. At most items of them are written, in the order FilteredEvents returns them.
    ''' </summary>
    Private Shared Sub GetRssFeed(ByVal context As HttpContext, ByVal items As Int16, ByVal viewer As ViewerAccess)
        Dim xOutStream As Stream = XmlResponseStream(context, String.Empty, "application/xml")
        Dim xWriter As New XmlTextWriter(xOutStream, System.Text.Encoding.UTF8)
        Dim orderedCollection As EventCollection
        ' Data holders
        Dim rssMessage As BasicEventInformation
        Dim message As InformationMessage = Nothing
        Dim eventsCollection As List(Of BasicEventInformation)
        ' Statistical holders
        Dim upperBound As Int32
        Dim idx As Int32
        Dim urlBase As String
        xWriter.Formatting = System.Xml.Formatting.Indented

        WriteRssStart(xWriter)
        ' A separate collection built on the default filter, so the feed's contents do not depend
        ' on the caller's saved filter settings.
        orderedCollection = New EventCollection(ViewerSettings.DefaultFilter)
        eventsCollection = orderedCollection.FilteredEvents(message)
        ' Write to stream.
        upperBound = Math.Min(CInt(items), eventsCollection.Count) - 1
        urlBase = String.Empty
        ' Item links are built only for viewers above Low trust. For others urlBase stays empty
        ' and AddRssItem leaves out the link element.
        If viewer.TrustLevel > TrustLevels.Low Then
            ' Token viewers get "token=<token>&" passed into the link format, so each link carries
            ' their token; other viewers get an empty string in that slot. The scheme, authority
            ' and path of the current request fill the other slots.
            If viewer.UserType = AuthenticationType.Token Then
                urlBase = String.Format(LogSettings.DefaultCulture, My.Resources.RssLinkId, context.Request.Url.Scheme, context.Request.Url.Authority, context.Request.Url.AbsolutePath, "token=" & viewer.Token & "&")
            Else
                urlBase = String.Format(LogSettings.DefaultCulture, My.Resources.RssLinkId, context.Request.Url.Scheme, context.Request.Url.Authority, context.Request.Url.AbsolutePath, String.Empty)
            End If
        End If
        ' Skips the loop when there are no events or items is not positive.
        If upperBound >= 0 Then
            For idx = 0 To upperBound
                rssMessage = eventsCollection(idx)
                AddRssItem(xWriter, rssMessage, urlBase)
            Next
        End If
        ' Closes the channel and rss elements that WriteRssStart left open, then ends the
        ' document.
        WriteRssClosing(xWriter)
        xWriter.Flush()
        ' Closing the writer closes the response stream, including any gzip wrapper from
        ' XmlResponseStream, so the compressed output is completed.
        xWriter.Close()
    End Sub

    ''' <summary>
    ''' True when the Accept-Encoding header contains "gzip" or "deflate" anywhere; a missing or
    ''' empty header gives False. CompressOutput and XmlResponseStream both use it to decide whether
    ''' to compress.
    ''' </summary>
    Private Shared Function GZipIsSupported() As Boolean
        Dim lAcceptEncoding As String = HttpContext.Current.Request.Headers("Accept-Encoding")
        If lAcceptEncoding IsNot Nothing AndAlso Not String.IsNullOrEmpty(lAcceptEncoding) Then
            If (lAcceptEncoding.Contains("gzip") OrElse lAcceptEncoding.Contains("deflate")) Then
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Writes a checkbox whose name and id are both name, followed by a label bound to it. Browsers
    ''' do not post an unchecked box at all, and SetPropertyValues relies on that: a missing field
    ''' means False, and any value means True.
    ''' </summary>
    Private Shared Sub RenderCheckBox(ByVal writer As HtmlTextWriter, ByVal name As String, ByVal labelText As String, ByVal checked As Boolean)
        writer.AddAttribute("name", name)
        writer.AddAttribute("id", name)
        writer.AddAttribute("type", "checkbox")
        If checked Then
            writer.AddAttribute("checked", "checked")
        End If
        writer.RenderBeginTag(HtmlTextWriterTag.Input)
        writer.RenderEndTag()
        writer.AddAttribute("for", name)
        writer.RenderBeginTag(HtmlTextWriterTag.Label)
        writer.Write(labelText)
        writer.RenderEndTag()
        writer.WriteLine()
    End Sub

    ''' <summary>
    ''' Writes the page header: the application heading, a "last updated" line whose tooltip
    ''' summarises the current view, and the menu of submit buttons. The buttons shown depend on the
    ''' page type, whether an item id is shown, whether there are events, and the viewer's trust
    ''' level. It reads _Filter, _EventCollection and _ViewCollection, so it must run after
    ''' ProcessRequest has loaded them.
    ''' </summary>
    Private Sub RenderPageHead(ByVal writer As HtmlTextWriter, ByVal id As String, ByVal typeofPage As InfoPageTypes)
        Dim strUpdateText As String
        Dim offSetText As String
        Dim headerSummaryTooltip As String = String.Empty

        writer.AddAttribute("class", "page_header")
        writer.RenderBeginTag(HtmlTextWriterTag.Div)
        writer.AddAttribute("class", "page_header_logo")
        writer.RenderBeginTag(HtmlTextWriterTag.H2)
        writer.Write(RSManager.GetTextResource("ViewerContainerText").Replace("{0}", LogSettings.ApplicationName))
        writer.RenderEndTag()
        writer.RenderEndTag()
        writer.WriteLine()

        ' There are three tooltip cases. The list view summarises the store, last update, date
        ' range and UTC offset; an item page names the id; an info page uses a fixed text.
        If typeofPage <> InfoPageTypes.InfoOnly Then
            If id = String.Empty Then
                ' Show default view summary
                headerSummaryTooltip = RSManager.GetTextResource("EventViewInformationSummary").Replace("{0}", _Filter.StoreName)
                headerSummaryTooltip = headerSummaryTooltip.Replace("{1}", UtcToDisplayDate(_EventCollection.LastUpdated()).ToString("T", LogSettings.DefaultCulture))
                headerSummaryTooltip = headerSummaryTooltip.Replace("{2}", UtcToDisplayDate(_Filter.EarliestDate).ToString("d", LogSettings.DefaultCulture))
                ' LatestDate is kept one day past the last day the user chose, because
                ' SetPropertyValues adds a day, so one day is taken off for display. Example: an
                ' end date entered as day 10 is stored as day 11 at midnight and shown here as day
                ' 10 again.
                headerSummaryTooltip = headerSummaryTooltip.Replace("{3}", UtcToDisplayDate(_Filter.LatestDate).AddDays(-1).ToString("d", LogSettings.DefaultCulture))
                headerSummaryTooltip = headerSummaryTooltip.Replace("{4}", UtcOffsetText())
            Else
                ' Show details of specific item in current view
                headerSummaryTooltip = RSManager.GetTextResource("EventViewInformationSingleSummary").Replace("{0}", id)
            End If
        Else
            ' Show summary for infomration page
            headerSummaryTooltip = RSManager.GetTextResource("EventViewInfoPageSummary")
        End If
        writer.AddAttribute("class", "last_update")
        writer.AddAttribute("title", headerSummaryTooltip)
        ' Combines the short date and the long time of LastUpdated after converting it to display
        ' time. {1} then gets the same UTC offset text as the tooltip.
        strUpdateText = RSManager.GetTextResource("EventViewLastUpdated").Replace("{0}", UtcToDisplayDate(_EventCollection.LastUpdated()).ToString("d", LogSettings.DefaultCulture) & " " & UtcToDisplayDate(_EventCollection.LastUpdated()).ToString("T", LogSettings.DefaultCulture))
        offSetText = UtcOffsetText()
        strUpdateText = strUpdateText.Replace("{1}", offSetText)
        writer.RenderBeginTag(HtmlTextWriterTag.H4)
        writer.Write(strUpdateText)
        writer.RenderEndTag()
        writer.WriteLine()

        writer.AddAttribute("class", "viewoptions_menu")
        writer.AddAttribute("id", "viewoptionsMenu")
        writer.RenderBeginTag(HtmlTextWriterTag.Div)

        ' Main navigation buttons
        writer.AddAttribute("name", "toStartPage")
        writer.AddAttribute("class", "to_StartPage")
        ' On the list view itself this button does nothing, because its click handler returns
        ' false. On other pages it submits the form with no command ProcessRequest acts on, so the
        ' request falls through to the default list view.
        If typeofPage = InfoPageTypes.None AndAlso _PageViewType = ViewerPageTypes.EventListView Then
            writer.AddAttribute("onclick", "return false;")
        End If
        writer.AddAttribute("title", RSManager.GetTextResource("ViewerSingleItemCloseButtonText"))
        writer.AddAttribute("type", "submit")
        writer.RenderBeginTag(HtmlTextWriterTag.Input)
        writer.RenderEndTag()

        ' Info pages get only the start-page button; the information, filter, export and delete
        ' buttons belong to the normal pages.
        If typeofPage = InfoPageTypes.None Then

            ' Option only shown for users in certain roles. Info page shows information from all machines, so
            ' only high level trust viewers should be able to see the information.
            If _CurrentViewer.TrustLevel > TrustLevels.Medium Then
                writer.AddAttribute("name", "getInformation")
                writer.AddAttribute("class", "get_Information")
                writer.AddAttribute("title", RSManager.GetTextResource("ViewerInfoLinkText"))
                writer.AddAttribute("type", "submit")
                writer.RenderBeginTag(HtmlTextWriterTag.Input)
                writer.RenderEndTag()
            End If

            If _PageViewType = ViewerPageTypes.EventListView OrElse _PageViewType = ViewerPageTypes.SingleEventDetails Then

                If id = String.Empty Then

                    ' Only show filtering on main page, not on individual item pages.
                    writer.AddAttribute("name", "filterView")
                    writer.AddAttribute("class", "filter_View")
                    writer.AddAttribute("title", RSManager.GetTextResource("ViewerMoreOptionsTitle"))
                    writer.AddAttribute("type", "submit")
                    writer.RenderBeginTag(HtmlTextWriterTag.Input)
                    writer.RenderEndTag()

                End If


                ' Count is used as a Boolean here, so any non-zero count shows the export and
                ' clear buttons and zero hides them.
                If _ViewCollection.Count Then
                    ' Export and clear links are only shown when there are events to export.

                    ' Export options. Can export entire list or selected (single events). Does not export
                    ' mutiple selections as the smaller API calls are faster than one big one. Also security
                    ' changes can happen in epochs, so it is possible that viewer trust levels could change
                    ' at any point in the set, meaning that data that 'should' be excluded is accidentally
                    ' included.
                    ' This feature is disabled for users with no trust, as savedSettings cookies can store
                    ' the state for the export action, meaning that the next time the user logs on, if they
                    ' have high trust, these settings are automatically applied, rather than being cleared.
                    If _CurrentViewer.TrustLevel > TrustLevels.Low Then
                        ' Without an id, the button asks for the whole filtered list
                        ' (listExportItems). With an id, its value is that id, which
                        ' ProcessRequest turns back into a Guid from the itemExport field.
                        If id = String.Empty Then
                            writer.AddAttribute("title", RSManager.GetTextResource("ViewerListExportItemsTitle"))
                            writer.AddAttribute("name", "listExportItems")
                            writer.AddAttribute("class", "list_ExportItems")
                            writer.AddAttribute("value", "true")
                        Else
                            writer.AddAttribute("title", RSManager.GetTextResource("ViewerSingleItemExportTitle"))
                            writer.AddAttribute("name", "itemExport")
                            writer.AddAttribute("class", "list_ExportItems")
                            writer.AddAttribute("value", id)
                        End If
                        writer.AddAttribute("type", "submit")
                        writer.RenderBeginTag(HtmlTextWriterTag.Input)
                        writer.RenderEndTag()

                        ' Only show clear (delete) options for users with sufficient rights.
                        If _CurrentViewer.TrustLevel = TrustLevels.High Then
                            ' The same split applies to deleting: listClearItems clears the whole
                            ' list, and itemDelete carries the single id. ProcessRequest acts on
                            ' either only for High trust, matching the check above.
                            If id = String.Empty Then
                                writer.AddAttribute("title", RSManager.GetTextResource("ViewerListClearItemsTitle"))
                                writer.AddAttribute("name", "listClearItems")
                                writer.AddAttribute("class", "delete_Items")
                                writer.AddAttribute("value", "true")
                            Else
                                writer.AddAttribute("title", RSManager.GetTextResource("ViewerSingleItemDeleteTitle"))
                                writer.AddAttribute("name", "itemDelete")
                                writer.AddAttribute("class", "delete_Items")
                                writer.AddAttribute("value", id)
                            End If
                            writer.AddAttribute("type", "submit")
                            writer.RenderBeginTag(HtmlTextWriterTag.Input)
                            writer.RenderEndTag()
                            writer.WriteLine()
                        End If
                    End If
                End If
            End If
        End If
        ' Closes the viewoptions_menu div. The page_header div was already closed right after the
        ' heading, so the update line and the menu follow it as siblings.
        writer.RenderEndTag()
        writer.WriteLine()
    End Sub

    ''' <summary>
    ''' Gets text represstation of the UTC offset time.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function UtcOffsetText() As String
        ' Builds the offset from the configured OffsetMinutes when offset time is enabled,
        ' otherwise from the server's local time zone at this moment. Whole hours give just the
        ' hour count; otherwise the text is the hours, a colon and the absolute minutes. Example:
        ' +5:30 gives "5:30", and -3:30 gives "-3:30" because the sign comes with the Hours part.
        Dim intHours As Integer
        Dim intMins As Integer
        Dim strOffSet As String = ""
        Dim offSetText As String = ""
        Dim utcOffset As TimeSpan

        If LogSettings.OffsetTimeIsEnabled Then
            utcOffset = LogSettings.OffsetMinutes
        Else
            utcOffset = TimeZone.CurrentTimeZone.GetUtcOffset(Now)
        End If
        If utcOffset.Minutes = 0 Then
            intHours = utcOffset.Hours
            offSetText = intHours.ToString(LogSettings.DefaultCulture)
        Else
            intHours = utcOffset.Hours
            strOffSet = intHours.ToString(LogSettings.DefaultCulture) & ":"
            intMins = Math.Abs(utcOffset.Minutes)
            offSetText = strOffSet & intMins.ToString(LogSettings.DefaultCulture)
        End If
        ' The resource is chosen by the sign of the whole offset, not by the text. Example: an
        ' offset of -0:30 has Hours 0, so the text is "0:30" with no minus sign, but TotalMinutes
        ' is -30 and the negative resource is used. A zero offset uses the neutral resource.
        Select Case utcOffset.TotalMinutes
            Case Is > 0
                Return RSManager.GetTextResource("ViewerUTCPositiveText").Replace("{0}", offSetText)
            Case Is < 0
                Return RSManager.GetTextResource("ViewerUTCNegativeText").Replace("{0}", offSetText)
            Case Else
                Return RSManager.GetTextResource("ViewerUTCText").Replace("{0}", offSetText)
        End Select
    End Function

    ''' <summary>
    ''' Performs basic GUID formatting validation.
    ''' </summary>
    ''' <param name="id"></param>
    ''' <returns></returns>
    ''' <remarks>May return a valid, empty GUID.</remarks>
    Private Shared Function ValidateID(ByVal id As String) As Guid
        ' Returns the parsed Guid, or the default Guid for an empty or malformed string; callers
        ' compare the result with New Guid() to decide whether to accept the id. In VB a Nothing
        ' string compares equal to String.Empty, so a null argument also yields the default Guid
        ' without a parse being attempted.
        Dim itemGuid As Guid
        Dim emptyGuid As Guid
        If id <> String.Empty Then
            Try
                ' The Guid constructor accepts several layouts: 32 plain digits, hyphenated, or
                ' wrapped in braces or parentheses. A string in none of them throws
                ' FormatException, which is turned into the default value below.
                itemGuid = New Guid(id)
                Return itemGuid
            Catch ex As FormatException
                Return emptyGuid
            End Try
        Else
            Return emptyGuid
        End If
    End Function

    ''' <summary>
    ''' Accepts a date from the start of 1970 up to the start of tomorrow (UTC) converted to display
    ''' time, with both ends inclusive. SetPropertyValues rejects filter dates outside this range.
    ''' </summary>
    Private Shared Function ValidEventDate(ByVal d1 As Date) As Boolean
        ' http://support.microsoft.com/default.aspx?scid=297091
        Dim startDate As Date = New Date(1970, 1, 1)
        ' The limit is tomorrow's UTC midnight in display time, so a display-time date for today
        ' passes even when display time is ahead of UTC.
        Dim endDate As Date = UtcToDisplayDate(Date.UtcNow.AddDays(1).Date)

        If startDate > d1 Then
            Return False
        ElseIf endDate < d1 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Closes the two elements WriteRssStart opened, channel and then rss, and ends the document.
    ''' The items written in between must be balanced for this pairing to hold.
    ''' </summary>
    Private Shared Function WriteRssClosing(ByVal xWriter As XmlTextWriter) As XmlTextWriter
        xWriter.WriteEndElement()
        xWriter.WriteEndElement()
        xWriter.WriteEndDocument()
        Return xWriter
    End Function

    ''' <summary>
    ''' Starts the XML document and opens the rss and channel elements, leaving channel open for the
    ''' items. The title and description take the application name into {0}, and the channel link is
    ''' the URL of the current request.
    ''' </summary>
    Private Shared Function WriteRssStart(ByVal xWriter As XmlTextWriter) As XmlTextWriter
        xWriter.WriteStartDocument()
        xWriter.WriteStartElement("rss")
        xWriter.WriteAttributeString("version", "2.0")
        ' This writes encoding as an attribute of the rss element. The encoding in the XML
        ' declaration comes from the UTF-8 encoding the XmlTextWriter was created with.
        xWriter.WriteAttributeString("encoding", "utf-8")
        xWriter.WriteStartElement("channel")
        xWriter.WriteElementString("title", RSManager.GetTextResource("ViewerRssTitle").Replace("{0}", LogSettings.ApplicationName))
        xWriter.WriteElementString("link", CurrentRequest.Url.ToString)
        xWriter.WriteElementString("description", RSManager.GetTextResource("ViewerRssDescription").Replace("{0}", LogSettings.ApplicationName))
        xWriter.WriteElementString("generator", LogSettings.ApplicationName & " RSS generator")
        Return xWriter
    End Function

    ''' <summary>
    ''' Prepares the response for a non-HTML body and returns the stream to write it to. Headers and
    ''' buffered output are cleared first so nothing written earlier ends up in the body, and a
    ''' non-empty fileName makes the body a download. When the client accepts compression, the
    ''' stream is a GZipStream over OutputStream with a matching Content-Encoding header, and the
    ''' caller must close it so the gzip trailer is written.
    ''' </summary>
    Private Shared Function XmlResponseStream(ByVal context As HttpContext, ByVal fileName As String, ByVal mimeType As String) As Stream
        context.Response.ClearHeaders()
        context.Response.Clear()
        context.Response.ContentType = mimeType
        If fileName <> String.Empty Then
            context.Response.AppendHeader("Content-Disposition", "attachment;filename=" & fileName)
        End If
        If GZipIsSupported() Then
            Dim fs As New GZipStream(context.Response.OutputStream, CompressionMode.Compress)
            context.Response.AppendHeader("Content-Encoding", "gzip")
            Return fs
        Else
            Return context.Response.OutputStream
        End If
    End Function

    ''' <summary>
    ''' Sets _Filter from the filter cookie. When forceReset is True or no cookie was sent, it
    ''' instead builds a copy of ViewerSettings.DefaultFilter field by field. The copy is a new
    ''' object, so later changes to _Filter leave the configured defaults untouched, and fields not
    ''' copied keep whatever the EventFilter constructor gives them.
    ''' </summary>
    Private Sub CreateFilter(ByVal context As HttpContext, ByVal forceReset As Boolean)
        Dim currentCookie As HttpCookie = context.Request.Cookies(My.Resources.CookieName)

        If forceReset OrElse (currentCookie Is Nothing) Then
            _Filter = New EventFilter
            _Filter.Audits = ViewerSettings.DefaultFilter.Audits
            _Filter.Errors = ViewerSettings.DefaultFilter.Errors
            _Filter.Information = ViewerSettings.DefaultFilter.Information
            _Filter.Warnings = ViewerSettings.DefaultFilter.Warnings
            _Filter.Heartbeats = ViewerSettings.DefaultFilter.Heartbeats
            _Filter.TextIsMatch = ViewerSettings.DefaultFilter.TextIsMatch
            _Filter.LatestDate = ViewerSettings.DefaultFilter.LatestDate
            _Filter.ItemsPerPage = ViewerSettings.DefaultFilter.ItemsPerPage
            _Filter.SearchString = ViewerSettings.DefaultFilter.SearchString
            _Filter.SortAscending = ViewerSettings.DefaultFilter.SortAscending
            _Filter.SortBy = ViewerSettings.DefaultFilter.SortBy
            _Filter.EarliestDate = ViewerSettings.DefaultFilter.EarliestDate
            ' The default store is used only if an enabled target matches it. Otherwise the first
            ' configured target is taken, enabled or not, and with no targets at all the in-memory
            ' store is used; Count is read as a Boolean.
            If LogSettings.EventLogTargets.Exists(Function(p) p.Target = ViewerSettings.DefaultFilter.Store AndAlso p.IsEnabled) Then
                _Filter.Store = ViewerSettings.DefaultFilter.Store
            ElseIf LogSettings.EventLogTargets.Count Then
                _Filter.Store = LogSettings.EventLogTargets(0).Target
            Else
                _Filter.Store = LogTargets.ToMemory
            End If
            ' The display name comes from a resource whose key is "ViewerStoreName" plus the enum
            ' name. For example, ToFile gives ViewerStoreNameToFile, the same key
            ' RenderFilterContainer uses for that store option.
            _Filter.StoreName = RSManager.GetTextResource("ViewerStoreName" & _Filter.Store.ToString())
            _Filter.RenderFilters = ViewerSettings.DefaultFilter.RenderFilters
            _Filter.TextOption() = ViewerSettings.DefaultFilter.TextOption
            _Filter.IsRegex = ViewerSettings.DefaultFilter.IsRegex
        Else
            ' The cookie holds the string SetFilterCookie wrote from _Filter.ToString(), and the
            ' EventFilter constructor rebuilds the filter from it.
            _Filter = New EventFilter(currentCookie.Value)
        End If
    End Sub

    ''' <summary>
    ''' Sends one event as a downloadable file named event_&lt;id&gt;.xml, with an EventInformation
    ''' root stamped with the current UTC time. When the id is empty, or the log returns no XML for
    ''' it, the root gets isError="true" and a not-found message naming the id and store; otherwise
    ''' the event XML becomes the root's content.
    ''' </summary>
    Private Sub EventXmlDocument(ByVal context As HttpContext, ByVal id As String)
        Dim output As Stream
        Dim xmlData As String = String.Empty
        Dim fileName As String
        Dim itemDetails As InformationMessage
        Dim itemXmlDoc As XmlDocument

        If id = String.Empty Then
            ' With no id, the invalid-id text stands in for it, so that text appears both in the
            ' error message and in the file name.
            id = RSManager.GetTextResource("ViewerEventIDNotValid")
        Else
            itemDetails = Nothing
            xmlData = _EventCollection.GetSingleEventXmlFromLog(id, itemDetails)
        End If

        itemXmlDoc = CreateXmlDocument(True, "EventInformation")
        itemXmlDoc.DocumentElement.SetAttribute("utcTime", XmlConvert.ToString(Date.UtcNow, XmlDateTimeSerializationMode.Utc))

        If xmlData = String.Empty Then
            ' Item was not returned
            itemXmlDoc.DocumentElement.SetAttribute("isError", "true")
            ' The message resource is formatted with the id as {0} and the store as {1}. It is
            ' assigned as InnerXml, so the result is parsed as markup rather than escaped.
            itemXmlDoc.DocumentElement.InnerXml = String.Format(LogSettings.DefaultCulture, RSManager.GetTextResource("ViewerEventLogItemNotFound"), id, _Filter.Store.ToString())
        Else
            ' Assigned as InnerXml, so the string from the log is parsed as an XML fragment; text
            ' that is not well-formed throws XmlException here.
            itemXmlDoc.DocumentElement.InnerXml = xmlData
        End If
        fileName = "event_" & id & ".xml"
        output = XmlResponseStream(context, fileName, "application/xml")
        Using writer As TextWriter = New StreamWriter(output)
            writer.Write(itemXmlDoc.OuterXml)
            writer.Flush()
            writer.Close()
        End Using
        ' Response.End stops the request once the file is written, so ProcessRequest does not
        ' continue past this call.
        context.Response.End()
    End Sub

    ''' <summary>
    ''' Exports every event in _ViewCollection, the whole filtered list rather than the visible
    ''' page, as one XML download. Each event's full XML is fetched from the log one at a time and
    ''' copied under its own EventInformation element. An event that comes back with error details,
    ''' or whose XML cannot be copied, gets an entry with its id, the error text and isError="true",
    ''' so the export keeps one child per listed event.
    ''' </summary>
    Private Sub ExportEventLog(ByVal context As HttpContext)
        Dim output As Stream
        Dim fileName As String
        Dim itemDetails As InformationMessage
        Dim logItem As BasicEventInformation
        Dim xmlItem As XmlElement
        Dim xmlDoc As XmlDocument
        Dim declaration As XmlDeclaration
        Dim exportElement As XmlElement

        ' The name fills the ExportLogFileName format with the store and a UTC stamp. "H" is not
        ' zero-padded, so 9:05 gives "905" and 14:30 gives "1430" in the time part.
        fileName = String.Format(LogSettings.DefaultCulture, My.Resources.ExportLogFileName, _Filter.Store.ToString(), Date.UtcNow.ToString("yyyyMMdd_Hmm_UTC", LogSettings.DefaultCulture))
        output = XmlResponseStream(context, fileName, "application/xml")

        xmlDoc = New XmlDocument
        declaration = xmlDoc.CreateXmlDeclaration("1.0", "utf-8", Nothing)
        xmlDoc.AppendChild(declaration)
        exportElement = xmlDoc.CreateElement("ExportedLog")
        exportElement.SetAttribute("utcTime", XmlConvert.ToString(Date.UtcNow, XmlDateTimeSerializationMode.Utc))
        xmlDoc.AppendChild(exportElement)

        ' Iterate through collection modifying the base values as required.
        For Each logItem In _ViewCollection
            ' Reset on each pass, so error details from the previous event cannot mark this one as
            ' failed.
            itemDetails = Nothing
            xmlItem = xmlDoc.CreateElement("EventInformation")
            Dim eventXml As XmlDocument = _EventCollection.GetSingleEventFromLog(logItem.EventID.ToString, itemDetails)
            Try
                ' A Nothing itemDetails means success, and the contents of the event document's
                ' root are copied under the new element.
                If itemDetails Is Nothing Then
                    xmlItem.InnerXml = eventXml.DocumentElement.InnerXml
                Else
                    SetElementValue(xmlItem, "EventID", logItem.EventID.ToString)
                    SetElementValue(xmlItem, "ErrorMessage", itemDetails.MessageString)
                    xmlItem.SetAttribute("isError", "true")
                End If
            Catch ex As XmlException
                ' Very small chance that an XML exception gets thrown because the event message has special characters that get interpreted.
                SetElementValue(xmlItem, "EventID", logItem.EventID.ToString)
                ' Parsing the event's markup into InnerXml can throw XmlException. The entry then
                ' records the exception text as its error, and the loop goes on with the next
                ' event.
                SetElementValue(xmlItem, "ErrorMessage", ex.Message)
                xmlItem.SetAttribute("isError", "true")
            End Try
            exportElement.AppendChild(xmlItem)
        Next
        ' Counts every child element, error entries included, so it equals the number of events in
        ' _ViewCollection.
        exportElement.SetAttribute("items", exportElement.ChildNodes.Count.ToString(LogSettings.DefaultCulture))

        ' Disposing the writer closes the response stream and any gzip wrapper. Unlike
        ' EventXmlDocument, this does not end the response; ProcessRequest simply leaves its
        ' Select afterwards.
        Using writer As TextWriter = New StreamWriter(output)
            writer.Write(xmlDoc.OuterXml)
            writer.Flush()
            writer.Close()
        End Using
    End Sub

    Private Function GetProcessingTimeString() As String
        Return My.Resources.PageProcessingTime.Replace("{0}", RSManager.GetTextResource("EventViewPageFooter").Replace("{0}", Math.Ceiling(Now.Subtract(_StartProcessPage).TotalMilliseconds).ToString)).Replace("{1}", My.Resources.ViewerCopyright.Replace("{0}", Date.UtcNow.Year.ToString(LogSettings.DefaultCulture)))
    End Function

    Private Sub LoadEventCollection()
        ' The cache key is a resource prefix plus the store's enum name, so each store has one
        ' shared entry whatever the other filter settings are.
        Dim key As String = My.Resources.EventCollectionCacheName & _Filter.Store.ToString
        Dim cached As EventCollection = CType(HttpRuntime.Cache(key), EventCollection)
        ' Each request gets a collection of its own with this request's filter. It takes over the
        ' cached one's LastUpdated and replaces it in the cache, so a full load it makes is kept.
        _EventCollection = New EventCollection(_Filter)
        If cached IsNot Nothing Then _EventCollection.LastUpdated = cached.LastUpdated
        ' Absolute expiry EventViewerCacheDuration seconds from now, with no sliding expiry
        ' (TimeSpan.Zero). Insert replaces any entry already under the key.
        HttpRuntime.Cache.Insert(key, _EventCollection, Nothing, Date.Now.AddSeconds(ViewerSettings.EventViewerCacheDuration), System.TimeSpan.Zero)
        ' The filter is given the collection's LastUpdated, so both report the same time.
        _Filter.LastUpdated = _EventCollection.LastUpdated
    End Sub

    ''' <summary>
    ''' Converts an event's XML document into an HTML string. XmlToText walks the elements into a
    ''' div, which is rendered through an HtmlTextWriter into a StringBuilder. startLevel is the
    ''' heading level of the root; ProcessRequest passes 2, so the root's own name gets no heading.
    ''' </summary>
    Private Function LogDetailsAsHtml(ByVal xml As XmlDocument, ByVal startLevel As Int16) As String
        Dim outDiv As New HtmlGenericControl("div")
        Dim htmlBuilder As New StringBuilder
        Dim htmlStringWriter As New StringWriter(htmlBuilder, LogSettings.DefaultCulture)
        Dim outputWriter As New HtmlTextWriter(htmlStringWriter)
        Dim firstElement As XmlElement
        Dim xmlComment As String

        firstElement = xml.DocumentElement
        Dim truncatedAttribute As XmlAttribute = firstElement.Attributes("truncated")
        xmlComment = String.Empty
        If truncatedAttribute IsNot Nothing Then
            ' A truncated document may carry a leading comment, which is shown as the first paragraph.
            Dim firstNode As XmlNode = firstElement.FirstChild
            If firstNode IsNot Nothing AndAlso firstNode.NodeType = XmlNodeType.Comment Then
                xmlComment = firstNode.InnerText
                ' XmlToText decides how to render an element by the node type of its first child,
                ' so the leading comment is removed first. Otherwise the comment, not the real
                ' content, would be the node it tests.
                firstElement.RemoveChild(firstElement.FirstChild)
            End If
            outDiv = XmlToText(xml.DocumentElement, outDiv, startLevel)
            ' Inserted at index 0 so it comes before the generated headings. It is added even when
            ' no comment was found, which gives an empty paragraph.
            outDiv.Controls.AddAt(0, CreateControl("p", "v", xmlComment))
        Else
            outDiv = XmlToText(xml.DocumentElement, outDiv, startLevel)
        End If
        outDiv.RenderControl(outputWriter)
        Return htmlBuilder.ToString
    End Function

    ''' <summary>
    ''' Closes what RenderDocumentStart left open, in reverse order: the pageContainer div, then,
    ''' after the footer and an optional script, the form, body and html elements. HtmlTextWriter's
    ''' RenderEndTag pops its own tag stack, so each call closes the most recently opened tag still
    ''' open.
    ''' </summary>
    Private Sub RenderDocumentEnd(ByVal writer As HtmlTextWriter, ByVal infoPageType As InfoPageTypes, ByVal id As String)
        writer.WriteLine()    ' Closes pageContainer
        writer.RenderEndTag()
        writer.WriteLine()
        writer.Write(GetProcessingTimeString)

        ' The client call is made only on the list view without an id, for viewers above Low
        ' trust, when there are events and this is not an info page. RenderDocumentStart loads the
        ' script library under the same trust condition.
        If _PageViewType = ViewerPageTypes.EventListView AndAlso id = String.Empty AndAlso _CurrentViewer.TrustLevel > TrustLevels.Low Then
            Dim viewCount As Int32
            viewCount = _ViewCollection.Count
            ' Count is read as a Boolean, so any non-zero count is true.
            If viewCount Then
                If infoPageType = InfoPageTypes.None Then
                    Dim builder As New StringBuilder()
                    builder.AppendLine("Spotafault_SetButtonAttributes();")
                    RenderScript(writer, builder.ToString())
                End If
            End If
        End If

        writer.RenderEndTag()   ' close form element.
        writer.RenderEndTag()   ' body element
        writer.RenderEndTag()   ' html element
    End Sub

    ''' <summary>
    ''' Wraps scriptText in a script element exactly as given. Nothing is encoded, so callers pass
    ''' complete script code.
    ''' </summary>
    Private Shared Sub RenderScript(ByVal writer As HtmlTextWriter, ByVal scriptText As String)
        writer.WriteLine()
        writer.AddAttribute("type", "text/javascript")
        writer.RenderBeginTag(HtmlTextWriterTag.Script)
        writer.Write(scriptText)
        writer.RenderEndTag()
        writer.WriteLine()
    End Sub

    ''' <summary>
    ''' Writes everything up to the start of the main content: the doctype, then html and head with
    ''' the title, charset meta, styles and, for viewers above Low trust, scripts and page
    ''' variables. It then opens body, the post-back form on the list view, the hidden
    ''' cookieless-filter and token fields, and the pageContainer div with the hidden pageState
    ''' field. The html, body, form and pageContainer elements are left open for RenderDocumentEnd.
    ''' </summary>
    Private Sub RenderDocumentStart(ByVal writer As HtmlTextWriter, ByVal title As String, ByVal cs As ClientScriptManager, ByVal viewer As ViewerAccess, ByVal infoPageType As InfoPageTypes, ByVal pageStatus As String, ByVal id As String)
        Dim outputLink As String
        Dim scriptLink As String
        Dim csspath As String

        ' DOCTYPE
        writer.Write("<!DOCTYPE html PUBLIC ""-//W3C//DTD XHTML 1.0 Strict//EN"" ""http://www.w3.org/TR/xhtml1/DTD/xhtml1-strict.dtd"">")
        writer.WriteLine()
        writer.AddAttribute("xmlns", "http://www.w3.org/1999/xhtml")
        writer.RenderBeginTag("html")

        ' Header elements
        writer.RenderBeginTag("head")
        writer.RenderBeginTag("title")
        writer.Write(title)
        writer.RenderEndTag()
        writer.WriteLine()

        writer.AddAttribute("http-equiv", "Content-type")
        writer.AddAttribute("content", "text/html;charset=UTF-8")
        writer.RenderBeginTag(HtmlTextWriterTag.Meta)
        writer.RenderEndTag()
        writer.WriteLine()

        ' CSS. Either the embedded resources or the configured external files.
        If ViewerSettings.ExternalCssPaths.Count = 0 Then
            writer.AddAttribute("type", "text/css")
            writer.RenderBeginTag("style")
            ' Embedded CSS is used when no external paths are configured. The inline stylesheet
            ' gets the web-resource URL of the embedded sprite image in {0}, and the embedded
            ' stylesheet is linked. The URLs come from the ClientScriptManager passed in, keyed on
            ' this type.
            writer.WriteLine(My.Resources.ViewerInlineCss.Replace("{0}", HtmlAttributeEncode(cs.GetWebResourceUrl(Me.GetType, "SpotAFault.spotafault_sprite.png"))))
            writer.RenderEndTag()

            writer.AddAttribute("rel", "stylesheet")
            writer.AddAttribute("type", "text/css")
            csspath = HtmlAttributeEncode(cs.GetWebResourceUrl(Me.GetType, "SpotAFault.spotafault_styles.css"))
            writer.AddAttribute("href", csspath)
            writer.RenderBeginTag("link")
            writer.RenderEndTag()
            writer.WriteLine()
        Else
            ' Each configured path becomes a link element, in configuration order.
            For Each item As String In ViewerSettings.ExternalCssPaths
                writer.AddAttribute("rel", "stylesheet")
                writer.AddAttribute("type", "text/css")
                writer.AddAttribute("href", item)
                writer.RenderBeginTag("link")
                writer.RenderEndTag()
                writer.WriteLine()
            Next
        End If

        ' Script libs
        If _CurrentViewer.TrustLevel > TrustLevels.Low Then
            ' The embedded library's script tag is written as literal text with the encoded URL
            ' put into {0}, so it has an explicit closing tag.
            outputLink = "<script type=""text/javascript"" src=""{0}""></script>"
            If ViewerSettings.ExternalScriptPaths.Count = 0 Then
                scriptLink = HtmlAttributeEncode(cs.GetWebResourceUrl(Me.GetType, "SpotAFault.spotafault_scripts.js"))
                writer.WriteLine(outputLink.Replace("{0}", scriptLink))
            Else
                For Each item As String In ViewerSettings.ExternalScriptPaths
                    writer.AddAttribute("type", "text/javascript")
                    writer.AddAttribute("src", item)
                    writer.RenderBeginTag("script")
                    writer.RenderEndTag()
                    writer.WriteLine()
                Next
            End If

            ' outer enclosure for page data processing, mostly script based.
            If infoPageType <> InfoPageTypes.None Then
                ' Info pages get the validation script resource; the list view instead gets global
                ' variables holding localised texts and counts.
                writer.AddAttribute("type", "text/javascript")
                writer.RenderBeginTag(HtmlTextWriterTag.Script)
                writer.WriteLine(My.Resources.ValidateInfoChecksScriptResource)
                writer.RenderEndTag()
            ElseIf _PageViewType = ViewerPageTypes.EventListView Then
                writer.AddAttribute("type", "text/javascript")
                writer.RenderBeginTag(HtmlTextWriterTag.Script)

                ' Define some variables for use elsewhere.
                writer.WriteLine("var ajaxErrorText = """ & RSManager.GetTextResource("ViewerAjaxErrorText") & """;")
                writer.WriteLine("var ajaxLoadingText = """ & RSManager.GetTextResource("ViewerAjaxLoadingText") & """;")
                writer.WriteLine("var moreDetails = """ & RSManager.GetTextResource("ViewerSingleItemDetails") & """;")
                writer.WriteLine("var ajaxFilterText = """ & RSManager.GetTextResource("ViewerFilterOptionsHeader") & """;")
                writer.WriteLine("var isValidRegexError = """ & RSManager.GetTextResource("ViewerFilterOptionsRegexError") & """;")
                ' Some events only need to be defined for trusted users,
                ' and it is faster to check this once, than have multiple script calls.
                If _CurrentViewer.TrustLevel = TrustLevels.High Then
                    ' The delete confirmations are defined only for High trust, matching the
                    ' delete buttons in RenderPageHead. {1} is the count of the whole filtered
                    ' list, not of the visible page.
                    writer.WriteLine("var confirmClearAll = """ & RSManager.GetTextResource("ViewerListClearItems").Replace("{0}", _Filter.StoreName).Replace("{1}", CStr(_ViewCollection.Count())) & """;")
                    writer.WriteLine("var confirmDeleteItem = """ & RSManager.GetTextResource("ViewerSingleItemDeleteText") & """;")
                End If
                writer.WriteLine("var confirmExportAll = """ & RSManager.GetTextResource("ViewerListExportItems").Replace("{0}", _Filter.StoreName).Replace("{1}", CStr(_ViewCollection.Count())) & """;")
                ' A delay of zero leaves the variable undefined; RenderInformationMessage uses -1
                ' as its off value instead.
                If ViewerSettings.AutoCloseDelay <> 0 Then
                    writer.WriteLine("var autoCloseDelay = " & ViewerSettings.AutoCloseDelay.ToString() & ";")
                End If
                writer.WriteLine("var closeInfobar = """ & RSManager.GetTextResource("ViewerSingleItemCloseInfobarText") & """;")

                writer.RenderEndTag()
            End If
        End If
        ' Closes the head element.
        writer.RenderEndTag()
        writer.WriteLine()

        ' Main doc
        writer.RenderBeginTag("body")
        ' The form exists only on the list view and posts back to this handler's own path. Every
        ' button rendered inside it therefore reaches ProcessRequest's POST branch.
        If _PageViewType = ViewerPageTypes.EventListView Then
            writer.AddAttribute("action", HttpContext.Current.Request.FilePath)
            writer.AddAttribute("method", "post")
            If id = String.Empty AndAlso infoPageType = InfoPageTypes.None Then
                ' The submit hook runs only on the plain list page, not on item or info pages.
                writer.AddAttribute("onsubmit", "Spotafault_GetPageState()")
            End If
            writer.RenderBeginTag(HtmlTextWriterTag.Form)
        End If

        ' Cookieless viewers carry their filter in this field. ProcessRequest rebuilds _Filter
        ' from settingsValue when a POST arrives without the cookie.
        If _IsCookieLess Then
            writer.AddAttribute("name", "settingsValue")
            writer.AddAttribute("type", "hidden")
            writer.AddAttribute("value", _Filter.ToString())
            writer.RenderBeginTag(HtmlTextWriterTag.Input)
            writer.RenderEndTag()
            writer.WriteLine()
        End If

        ' Token viewers get their token back in a hidden field, so each post carries it. It is
        ' URL-encoded before being put in the value attribute.
        If viewer.UserType = AuthenticationType.Token Then
            writer.AddAttribute("id", "token")
            writer.AddAttribute("name", "token")
            writer.AddAttribute("type", "hidden")
            writer.AddAttribute("value", System.Web.HttpUtility.UrlEncode(viewer.Token))
            writer.RenderBeginTag(System.Web.UI.HtmlTextWriterTag.Input)
            writer.RenderEndTag()
            writer.WriteLine()
        End If

        ' Left open here and closed first in RenderDocumentEnd.
        writer.AddAttribute("id", "pageContainer")
        writer.RenderBeginTag(HtmlTextWriterTag.Div)
        writer.AddAttribute("name", "pageState")
        writer.AddAttribute("id", "pageState")
        writer.AddAttribute("type", "hidden")
        ' pageStatus has the form "filterState,listState", e.g. "collapse,expand". ProcessRequest
        ' checks a posted value against the ValidPageStatus pattern before splitting it on the
        ' comma.
        writer.AddAttribute("value", pageStatus)
        writer.RenderBeginTag(HtmlTextWriterTag.Input)
        writer.RenderEndTag()
    End Sub

    ''' <summary>
    ''' Renders one page of _ViewCollection: a header saying which items are shown, a ul with one li
    ''' per event, and, when the list is longer than one page, a row of page-number buttons.
    ''' PageIndex in _Filter is first pulled back into range.
    ''' </summary>
    Private Sub RenderEventLogItems(ByVal writer As HtmlTextWriter)
        Dim viewCount As Int32
        Dim startIndex As Int32
        Dim endIndex As Int32
        Dim lblText As String
        Dim start As Int32
        Dim s_itemClass As String

        viewCount = _ViewCollection.Count
        ' The Min and the loop pull a page index beyond the end back to the last page. Example: 25
        ' events at 10 per page with PageIndex 5: Min gives 5, then 50, 40 and 30 exceed 24, so it
        ' drops to 2 and items 21 to 25 are shown. With no events PageIndex becomes -1, startIndex
        ' 0 and endIndex -1, so no items are rendered.
        _Filter.PageIndex = Math.Min(_Filter.PageIndex, viewCount - 1)

        While _Filter.PageIndex * _Filter.ItemsPerPage > viewCount - 1
            _Filter.PageIndex -= 1
        End While

        ' Setup of the basic info to show in the items.
        writer.WriteLine()
        ' Max keeps startIndex at 0 when PageIndex is -1 for an empty list.
        startIndex = Math.Max(_Filter.PageIndex * _Filter.ItemsPerPage, 0)
        endIndex = Math.Min(startIndex + _Filter.ItemsPerPage - 1, viewCount - 1)

        ' Allow sighted users to see a helpful page header
        ' that also changes with pagination.
        writer.AddAttribute("id", "eventsHeader")
        writer.RenderBeginTag(HtmlTextWriterTag.Div)
        lblText = String.Empty
        ' There are three header forms: none, a single item, or a range, with positions shown
        ' 1-based. Example: startIndex 20 and endIndex 24 of 25 give 21, 25 and 25 as the format
        ' arguments.
        If viewCount = 0 Then
            lblText = RSManager.GetTextResource("ViewerNoItemsAvailable")
        ElseIf startIndex = endIndex Then
            lblText = String.Format(LogSettings.DefaultCulture, RSManager.GetTextResource("ViewerListHeaderSingleItemText"), startIndex + 1, viewCount)
        Else
            lblText = String.Format(LogSettings.DefaultCulture, RSManager.GetTextResource("ViewerListHeaderMultipleItemsText"), startIndex + 1, endIndex + 1, viewCount)
        End If
        writer.Write(lblText)
        writer.RenderEndTag()
        writer.WriteLine()

        ' add new collection holder
        writer.AddAttribute("class", "events")
        writer.AddAttribute("id", "events")
        writer.RenderBeginTag(HtmlTextWriterTag.Ul)
        For start = startIndex To endIndex
            Dim info As BasicEventInformation = _ViewCollection(start)

            writer.RenderBeginTag(HtmlTextWriterTag.Li)

            ' Setup the header containers
            s_itemClass = String.Empty
            ' Both audit types share one CSS class; any other type leaves the class empty.
            Select Case info.EventType
                Case EventLogTypes.Error
                    s_itemClass = "error_itemheader"
                Case EventLogTypes.SuccessAudit, EventLogTypes.FailureAudit
                    s_itemClass = "audit_itemheader"
                Case EventLogTypes.Information
                    s_itemClass = "info_itemheader"
                Case EventLogTypes.Warning
                    s_itemClass = "warning_itemheader"
                Case EventLogTypes.Heartbeat
                    s_itemClass = "heartbeat_itemheader"
            End Select
            writer.AddAttribute("class", s_itemClass)
            writer.RenderBeginTag(HtmlTextWriterTag.P)

            ' Render into element
            Dim itemHeader As String
            ' The placeholders are {0} application, {1} event type, {2} event code, {3} event id
            ' and {4} detail code (in the current culture).
            itemHeader = RSManager.GetTextResource("ViewerSingleItemSubject").Replace("{0}", info.ApplicationName).Replace("{1}", info.EventType.ToString).Replace("{2}", CStr(info.EventCode)).Replace("{3}", info.EventID.ToString).Replace("{4}", info.EventDetailCode.ToString(CultureInfo.CurrentCulture))
            writer.AddAttribute("class", "event_header_text")
            writer.RenderBeginTag(HtmlTextWriterTag.Span)
            writer.Write(itemHeader)
            writer.RenderEndTag()
            writer.RenderEndTag()

            Dim dt As Date
            dt = UtcToDisplayDate(info.EventTime)
            Dim timeDetails As String
            ' Shows the day name, then the general date/time pattern in display time, then the
            ' relative age, which TimeSinceEventString computes from the stored UTC time.
            timeDetails = dt.ToString("dddd' '", LogSettings.DefaultCulture) & dt.ToString("G", LogSettings.DefaultCulture) & TimeSinceEventString(info.EventTime)
            writer.AddAttribute("class", "event_time")
            writer.RenderBeginTag(HtmlTextWriterTag.P)
            writer.Write(timeDetails)
            writer.RenderEndTag()

            writer.AddAttribute("class", "event_message")
            writer.RenderBeginTag(HtmlTextWriterTag.P)
            writer.RenderBeginTag(HtmlTextWriterTag.Span)
            writer.Write(info.EventMessage)
            writer.RenderEndTag()
            ' A details button whose value is the event id. ProcessRequest accepts it from the
            ' itemDetails field only for viewers above Low trust, and only if it parses as a Guid.
            If _CurrentViewer.TrustLevel > TrustLevels.Low Then
                writer.AddAttribute("class", "item_details")
                writer.AddAttribute("name", "itemDetails")
                writer.AddAttribute("type", "submit")
                writer.AddAttribute("value", info.EventID.ToString)
                writer.RenderBeginTag(HtmlTextWriterTag.Input)
                writer.RenderEndTag()
            End If
            writer.RenderEndTag()

            writer.WriteLine()
            writer.RenderEndTag()
            writer.WriteLine()
        Next
        writer.RenderEndTag()
        writer.WriteLine()

        ' Page options go after the listing in the source order as screen readers get the information presented at the point of use.
        If viewCount > _Filter.ItemsPerPage Then
            Dim intPageCount As Int32
            Dim cnt As Int32
            Dim strCntArray As String
            writer.AddAttribute("class", "navigator")
            writer.RenderBeginTag(HtmlTextWriterTag.Div)
            ' The highest zero-based page index. Example: 25 events at 10 per page give
            ' Ceiling(2.5) = 3, minus 1 = 2, so buttons 1, 2 and 3 are written.
            intPageCount = CInt(Math.Ceiling(CDbl(viewCount) / CDbl(_Filter.ItemsPerPage)) - 1)

            For cnt = 0 To intPageCount
                ' Keep ArrayIndex 1 based for rendering to client, but 0 based internally.
                writer.AddAttribute("name", "pageIndex")
                strCntArray = (cnt + 1).ToString(LogSettings.DefaultCulture)
                writer.AddAttribute("value", strCntArray)
                writer.AddAttribute("type", "submit")
                ' The current page's button is disabled, so it cannot be submitted. Button values
                ' are 1-based, and ProcessRequest subtracts one.
                If cnt = _Filter.PageIndex Then
                    writer.AddAttribute("class", "navigator_selected")
                    writer.AddAttribute("disabled", "disabled")
                End If
                writer.RenderBeginTag(HtmlTextWriterTag.Input)
                writer.RenderEndTag()
            Next cnt
            writer.RenderEndTag()
        End If
    End Sub

    ''' <summary>
    ''' Writes the filter form. Field names must match the keys SetPropertyValues reads: logStores,
    ''' itemCount, the five type checkboxes, startDate, endDate, filterTypes, filterMatch,
    ''' filterText, isRegex, sortTypes and sortAscending. The filterDisplay and filterReset buttons
    ''' must match what ProcessRequest tests. renderHeader adds a heading paragraph above the list.
    ''' </summary>
    Private Sub RenderFilterContainer(ByVal writer As HtmlTextWriter, ByVal renderHeader As Boolean)
        Dim outList As New List(Of Integer)
        Dim setItemCount As Integer
        Dim stringContent As String
        Dim formatString As String
        Dim itemCount As String()
        Dim resultingString As String
        Dim cachedCount As Integer
        Dim idx As Integer
        Dim sortTypes As String()
        Dim itemSortCount As Integer

        ' Wrapper content
        If renderHeader Then
            writer.AddAttribute("id", "filterHeader")
            writer.RenderBeginTag(HtmlTextWriterTag.P)
            writer.Write(RSManager.GetTextResource("ViewerFilterOptionsHeader"))
            writer.RenderEndTag()
        End If
        ' Populate filtering preferences to the target browser.
        writer.RenderBeginTag(HtmlTextWriterTag.Ul)

        ' Log store selections
        ' Selection box.
        writer.RenderBeginTag(HtmlTextWriterTag.Li)
        writer.RenderBeginTag(HtmlTextWriterTag.P)
        writer.Write(RSManager.GetTextResource("ViewerFilterOptionsStore"))
        writer.RenderEndTag()
        writer.AddAttribute("name", "logStores")
        writer.AddAttribute("id", "logStores")
        writer.RenderBeginTag(HtmlTextWriterTag.Select)
        ' For DB logging.
        writer.AddAttribute("value", LogTargets.ToMSSQL.ToString())
        ' Store option values are LogTargets enum names, which SetPropertyValues checks with
        ' Enum.IsDefined and parses back. The option matching _Filter.Store is pre-selected.
        If _Filter.Store = LogTargets.ToMSSQL Then
            writer.AddAttribute(HtmlTextWriterAttribute.Selected, "selected")
        End If
        writer.RenderBeginTag(HtmlTextWriterTag.Option)
        ' Determine string as variable
        writer.Write(RSManager.GetTextResource("ViewerStoreNameToMSSQL"))
        writer.RenderEndTag()
        writer.WriteLine()
        ' Create the option box.
        ' For File logging.
        writer.AddAttribute("value", LogTargets.ToFile.ToString())
        If _Filter.Store = LogTargets.ToFile Then
            writer.AddAttribute(HtmlTextWriterAttribute.Selected, "selected")
        End If
        writer.RenderBeginTag(HtmlTextWriterTag.Option)
        writer.Write(RSManager.GetTextResource("ViewerStoreNameToFile"))
        writer.RenderEndTag()

        writer.WriteLine()
        ' For memory logging
        writer.AddAttribute("value", LogTargets.ToMemory.ToString())
        If _Filter.Store = LogTargets.ToMemory Then
            writer.AddAttribute(HtmlTextWriterAttribute.Selected, "selected")
        End If
        writer.RenderBeginTag(HtmlTextWriterTag.Option)
        ' Determine string as variable
        writer.Write(RSManager.GetTextResource("ViewerStoreNameToMemory"))
        writer.RenderEndTag()

        writer.WriteLine()
        ' Close selection box
        writer.RenderEndTag()
        writer.WriteLine()
        writer.RenderEndTag()

        ' Item count selection
        writer.RenderBeginTag(HtmlTextWriterTag.Li)
        writer.RenderBeginTag(HtmlTextWriterTag.P)
        writer.Write(RSManager.GetTextResource("ViewerFilterOptionsItems"))
        writer.RenderEndTag()

        ' Selection box
        writer.AddAttribute("name", "itemCount")
        writer.AddAttribute("id", "itemCount")
        writer.RenderBeginTag(HtmlTextWriterTag.Select)
        ' Option list
        ' Ensure that the predefined values for this variable are loaded
        ' and that the default option is available for use.
        stringContent = My.Resources.ItemsPerPage

        ' The page-size choices come from a comma-separated resource. Integer.Parse is used, so a
        ' non-numeric entry there throws when the form renders.
        itemCount = stringContent.Split(","c)
        For idx = 0 To itemCount.Length - 1
            outList.Add(Integer.Parse(itemCount(idx), LogSettings.DefaultCulture))
        Next
        ' Insert the domain default item count if it does not exist in the static array
        cachedCount = outList.Find(Function(p) p = ViewerSettings.DefaultFilter.ItemsPerPage)
        ' Find returns the matching value, or 0 when there is none, so 0 means the configured
        ' default page size is missing from the list. Example: list 10,25,50 with default 20: Find
        ' gives 0, 20 is added, and after Sort the options are 10, 20, 25, 50.
        If cachedCount = 0 Then
            outList.Add(ViewerSettings.DefaultFilter.ItemsPerPage)
        End If

        ' Sort the list in array order
        outList.Sort()

        For Each setItemCount In outList
            writer.AddAttribute("value", setItemCount.ToString(LogSettings.DefaultCulture))
            ' If the filter's page size is none of the listed values, no option is marked and the
            ' browser shows the first.
            If setItemCount = _Filter.ItemsPerPage Then
                writer.AddAttribute(HtmlTextWriterAttribute.Selected, "selected")
            End If
            writer.RenderBeginTag(HtmlTextWriterTag.Option)
            ' Determine string as variable
            resultingString = setItemCount.ToString(LogSettings.DefaultCulture)
            writer.Write(resultingString)
            writer.RenderEndTag()
            writer.WriteLine()
        Next
        ' Close selection box
        writer.RenderEndTag()
        writer.WriteLine()
        writer.RenderEndTag()

        ' Event types
        writer.AddAttribute("class", "filter_types")
        writer.RenderBeginTag(HtmlTextWriterTag.Li)
        writer.RenderBeginTag(HtmlTextWriterTag.P)
        writer.Write(RSManager.GetTextResource("ViewerFilterOptionsTypes"))
        writer.RenderEndTag()
        RenderCheckBox(writer, "audit", RSManager.GetTextResource("ViewerEventNameAudits"), _Filter.Audits)
        RenderCheckBox(writer, "error", RSManager.GetTextResource("ViewerEventNameErrors"), _Filter.Errors)
        RenderCheckBox(writer, "heartbeat", RSManager.GetTextResource("ViewerEventNameHeartbeats"), _Filter.Heartbeats)
        RenderCheckBox(writer, "info", RSManager.GetTextResource("ViewerEventNameInfo"), _Filter.Information)
        RenderCheckBox(writer, "warning", RSManager.GetTextResource("ViewerEventNameWarnings"), _Filter.Warnings)
        writer.RenderEndTag()

        ' Event date options
        writer.AddAttribute("class", "filter_dates")
        writer.RenderBeginTag(HtmlTextWriterTag.Li)
        writer.RenderBeginTag(HtmlTextWriterTag.P)
        writer.Write(RSManager.GetTextResource("ViewerFilterOptionsDates"))
        writer.RenderEndTag()

        ' Earliest date
        writer.AddAttribute("for", "startDate")
        writer.RenderBeginTag(HtmlTextWriterTag.Label)
        writer.Write(RSManager.GetTextResource("ViewerFilterOptionsDate1"))
        writer.RenderEndTag()
        ' The culture's short date pattern is shown as the tooltip, and the values below are
        ' written with "d", the same pattern. What the user sees and edits is therefore in the
        ' form SetPropertyValues parses with DefaultCulture.
        formatString = LogSettings.DefaultCulture.DateTimeFormat.ShortDatePattern

        writer.AddAttribute("name", "startDate")
        writer.AddAttribute("id", "startDate")
        writer.AddAttribute("type", "text")
        writer.AddAttribute("title", formatString)
        writer.AddAttribute("value", UtcToDisplayDate(_Filter.EarliestDate).ToString("d", LogSettings.DefaultCulture))
        writer.RenderBeginTag(HtmlTextWriterTag.Input)
        writer.RenderEndTag()

        ' Latest date
        writer.AddAttribute("for", "endDate")
        writer.RenderBeginTag(HtmlTextWriterTag.Label)
        writer.Write(RSManager.GetTextResource("ViewerFilterOptionsDate2"))
        writer.RenderEndTag()

        writer.AddAttribute("name", "endDate")
        writer.AddAttribute("id", "endDate")
        writer.AddAttribute("type", "text")
        writer.AddAttribute("title", formatString)
        ' LatestDate is stored one day past the chosen end, so a day is subtracted to show the
        ' date the user picked.
        writer.AddAttribute("value", UtcToDisplayDate(_Filter.LatestDate).AddDays(-1).ToString("d", LogSettings.DefaultCulture))
        writer.RenderBeginTag(HtmlTextWriterTag.Input)
        writer.RenderEndTag()
        writer.RenderEndTag()

        ' General search.
        writer.RenderBeginTag(HtmlTextWriterTag.Li)
        writer.RenderBeginTag(HtmlTextWriterTag.P)
        writer.Write(RSManager.GetTextResource("ViewerFilterOptionsSearch"))
        writer.RenderEndTag()
        writer.AddAttribute("name", "filterTypes")
        writer.AddAttribute("id", "filterTypes")
        writer.RenderBeginTag(HtmlTextWriterTag.Select)

        ' Render values for options. Order is important here. 
        ' Array code should be left to right. Option values represent the array index in a 1 based (not 0) system.
        sortTypes = New String() {"None", RSManager.GetTextResource("ViewerAllProperties"), RSManager.GetTextResource("FriendlyNameAppName"), RSManager.GetTextResource("FriendlyNameEventCode"), RSManager.GetTextResource("FriendlyNameEventDetailCode"), RSManager.GetTextResource("FriendlyNameEventMessage")}

        ' The loop starts at 1 to skip the "None" entry, so each option value equals its array
        ' index. SetPropertyValues casts the posted number straight to TextFilterOptions, so this
        ' array's order must follow that enum's numbering.
        For itemSortCount = 1 To sortTypes.Length - 1
            ' Optional items
            writer.AddAttribute("value", itemSortCount.ToString(LogSettings.DefaultCulture))
            If itemSortCount = _Filter.TextOption Then
                writer.AddAttribute(HtmlTextWriterAttribute.Selected, "selected")
            End If
            writer.RenderBeginTag(HtmlTextWriterTag.Option)
            writer.Write(sortTypes(itemSortCount))
            writer.RenderEndTag()
            writer.WriteLine()
        Next

        writer.RenderEndTag()
        writer.WriteLine()

        ' Provide option for matching/no match pattern selection
        writer.AddAttribute("name", "filterMatch")
        writer.AddAttribute("id", "filterMatch")
        writer.RenderBeginTag(HtmlTextWriterTag.Select)

        ' Two options, with values 0 (no match) and 1 (match); the selected one follows
        ' TextIsMatch.
        sortTypes = New String() {RSManager.GetTextResource("ViewerFilterNoMatch"), RSManager.GetTextResource("ViewerFilterMatch")}
        itemSortCount = 0
        If (_Filter.TextIsMatch) Then itemSortCount = 1
        For idx = 0 To sortTypes.Length - 1
            ' Optional items
            writer.AddAttribute("value", idx.ToString(LogSettings.DefaultCulture))
            If idx = itemSortCount Then
                writer.AddAttribute(HtmlTextWriterAttribute.Selected, "selected")
            End If
            writer.RenderBeginTag(HtmlTextWriterTag.Option)
            writer.Write(sortTypes(idx))
            writer.RenderEndTag()
            writer.WriteLine()
        Next
        writer.RenderEndTag()
        writer.WriteLine()

        writer.AddAttribute("name", "filterText")
        writer.AddAttribute("id", "filterText")
        writer.AddAttribute("type", "text")
        writer.AddAttribute("value", _Filter.SearchString)
        writer.RenderBeginTag(HtmlTextWriterTag.Input)
        writer.RenderEndTag()

        ' When unchecked, the isRegex field is absent and SetPropertyValues turns regex matching
        ' off.
        RenderCheckBox(writer, "isRegex", RSManager.GetTextResource("ViewerFilterOptionsSearchRegex"), _Filter.IsRegex)
        writer.RenderEndTag()

        ' Sorting
        writer.RenderBeginTag(HtmlTextWriterTag.Li)
        writer.RenderBeginTag(HtmlTextWriterTag.P)
        writer.Write(RSManager.GetTextResource("ViewerFilterOptionsSort"))
        writer.RenderEndTag()
        writer.AddAttribute("name", "sortTypes")
        writer.AddAttribute("id", "sortTypes")
        writer.RenderBeginTag(HtmlTextWriterTag.Select)
        ' Render values for options. Order is important here. 
        ' Array code should be left to right. Option values represent the array index in a 1 based (not 0) system.
        sortTypes = New String() {"None", RSManager.GetTextResource("FriendlyNameAppName"), RSManager.GetTextResource("FriendlyNameEventTime"), RSManager.GetTextResource("FriendlyNameEventCode"), RSManager.GetTextResource("FriendlyNameEventDetailCode"), RSManager.GetTextResource("FriendlyNameEventType"), RSManager.GetTextResource("FriendlyNameEventMessage")}

        ' Sorting uses the same scheme: values 1 to 6 equal the array indexes and are cast to
        ' EventSortOption.
        For itemSortCount = 1 To sortTypes.Length - 1
            ' Optional items
            writer.AddAttribute("value", itemSortCount.ToString(LogSettings.DefaultCulture))
            If itemSortCount = _Filter.SortBy Then
                writer.AddAttribute(HtmlTextWriterAttribute.Selected, "selected")
            End If
            writer.RenderBeginTag(HtmlTextWriterTag.Option)
            writer.Write(sortTypes(itemSortCount))
            writer.RenderEndTag()
            writer.WriteLine()
        Next

        writer.RenderEndTag()
        ' Read by SetPropertyValues only when a sortTypes value is posted and parses.
        writer.AddAttribute("name", "sortAscending")
        writer.AddAttribute("id", "sortAscending")
        writer.AddAttribute("type", "checkbox")
        If _Filter.SortAscending() Then
            writer.AddAttribute("checked", "checked")
        End If
        writer.RenderBeginTag(HtmlTextWriterTag.Input)
        writer.RenderEndTag()
        writer.AddAttribute("for", "sortAscending")
        writer.RenderBeginTag(HtmlTextWriterTag.Label)
        writer.Write(RSManager.GetTextResource("ViewerFilterOptionsSortAscending"))
        writer.RenderEndTag()
        writer.WriteLine()
        writer.RenderEndTag()

        ' Controls
        writer.AddAttribute("class", "submit")
        writer.RenderBeginTag(HtmlTextWriterTag.Li)
        writer.AddAttribute("name", "filterDisplay")
        writer.AddAttribute("id", "filterDisplay")
        writer.AddAttribute("title", RSManager.GetTextResource("ViewerFilterOptionsDisplayTitle"))
        writer.AddAttribute("type", "submit")
        writer.AddAttribute("value", RSManager.GetTextResource("ViewerFilterOptionsDisplay"))
        ' The click handler's return value decides submission; a false result from the client-side
        ' regex check cancels the post.
        writer.AddAttribute("onclick", "return Spotafault_ValidateRegex();")
        writer.RenderBeginTag(HtmlTextWriterTag.Input)
        writer.RenderEndTag()

        ' ProcessRequest answers this button by rebuilding the filter from the defaults and
        ' keeping the filter box open.
        writer.AddAttribute("name", "filterReset")
        writer.AddAttribute("id", "filterReset")
        writer.AddAttribute("title", RSManager.GetTextResource("ViewerFilterOptionsResetTitle"))
        writer.AddAttribute("type", "submit")
        writer.AddAttribute("value", RSManager.GetTextResource("ViewerFilterOptionsReset"))
        writer.RenderBeginTag(HtmlTextWriterTag.Input)
        writer.RenderEndTag()
        writer.RenderEndTag()

        ' Clear HTML elements
        writer.AddAttribute("class", "clear")
        writer.RenderBeginTag(HtmlTextWriterTag.Li)
        writer.RenderEndTag()
        writer.RenderEndTag()    ' End 'ul

    End Sub

    ''' <summary>
    ''' Shows an information or error message in a bar that removes itself when clicked. {0} gets
    ''' AffectedItems and {1} the store name. The text is written without encoding;
    ''' SetPropertyValues HTML-encodes the user input it puts into error messages. Unless
    ''' AutoCloseDelay is -1, a script is added that closes the bar after that delay.
    ''' </summary>
    Private Sub RenderInformationMessage(ByVal writer As HtmlTextWriter, ByVal message As InformationMessage)
        If message.TypeOfMessage = MessageTypes.InformationMessage Then
            writer.AddAttribute("class", "information_message")
        Else
            writer.AddAttribute("class", "error_message")
        End If
        writer.AddAttribute("id", "infoBar")
        writer.AddAttribute("title", RSManager.GetTextResource("ViewerInformationCloseTitle"))
        ' Calls script on client
        writer.AddAttribute("onclick", "Spotafault_Remove(new Array(this))")
        writer.RenderBeginTag(HtmlTextWriterTag.P)
        writer.RenderBeginTag(HtmlTextWriterTag.Span)
        writer.Write(message.MessageString.Replace("{0}", CStr(message.AffectedItems)).Replace("{1}", _Filter.StoreName))
        writer.RenderEndTag()
        writer.RenderEndTag()
        writer.WriteLine()
        If ViewerSettings.AutoCloseDelay <> -1 Then
            writer.AddAttribute("type", "text/javascript")
            writer.RenderBeginTag(HtmlTextWriterTag.Script)
            writer.Write(My.Resources.AutoCloseInfoBar.Replace("{0}", ViewerSettings.AutoCloseDelay.ToString()))
            writer.RenderEndTag()
        End If
    End Sub

    ''' <summary>
    ''' Writes the filter string as a cookie with no expiry set, marked HttpOnly so page scripts
    ''' cannot read it; CreateFilter reads it back on the next request. Every dispatch branch of
    ''' ProcessRequest calls it before producing output; the RSS path exits before reaching the
    ''' dispatch.
    ''' </summary>
    Private Sub SetFilterCookie(ByVal context As HttpContext)
        Dim lCookie As HttpCookie = New HttpCookie(My.Resources.CookieName, _Filter.ToString())

        lCookie.HttpOnly = True
        context.Response.Cookies.Add(lCookie)
    End Sub

    ''' <summary>
    ''' Copies the posted filter form into _Filter. Missing checkbox fields mean False, while other
    ''' values that are missing or do not parse leave the filter's current value unchanged. Date
    ''' problems are reported by replacing message, which is ByRef so ProcessRequest can render it.
    ''' </summary>
    Private Sub SetPropertyValues(ByVal form As System.Collections.Specialized.NameValueCollection, ByRef message As InformationMessage)
        ' Get all of the relevant form elements and post to the filter
        Dim auditsOn As String
        Dim errorOn As String
        Dim infoOn As String
        Dim warningOn As String
        Dim heartbeatOn As String

        ' Logging store
        Dim logStore As String
        logStore = form("logStores")
        ' Enum.IsDefined with a string compares against member names exactly, so "ToFile" passes
        ' while "tofile" or a number string does not, and Enum.Parse cannot fail after it.
        If logStore IsNot Nothing AndAlso [Enum].IsDefined(GetType(LogTargets), logStore) Then
            Dim store As LogTargets = CType([Enum].Parse(GetType(LogTargets), logStore), LogTargets)
            ' Only a real change of store resets the name and clears the cache; reposting the same
            ' store leaves both alone.
            If store <> _Filter.Store Then
                _Filter.Store = store
                _Filter.StoreName = RSManager.GetTextResource("ViewerStoreName" & store.ToString())
                ' Clear the current cache.
                If Not _EventCollection Is Nothing Then _EventCollection.ClearFromCache()
            End If
        End If

        ' Number of items to show
        Dim strItemCount As String
        Dim intCount As Int32
        strItemCount = form("itemCount")
        If strItemCount IsNot Nothing Then
            ' Only positive numbers are taken, and a new page size sends the view back to the
            ' first page. The select always posts a value, so applying the filter form normally
            ' resets PageIndex to 0.
            If Int32.TryParse(strItemCount, intCount) AndAlso intCount > 0 Then
                _Filter.ItemsPerPage() = intCount
                _Filter.PageIndex = 0
            End If
        End If

        ' Events we will show
        auditsOn = form("audit")
        ' The presence of each checkbox, not its value, decides whether that event type is shown.
        If auditsOn Is Nothing Then
            _Filter.Audits = False
        Else
            _Filter.Audits = True
        End If
        errorOn = form("error")
        If errorOn Is Nothing Then
            _Filter.Errors = False
        Else
            _Filter.Errors = True
        End If
        infoOn = form("info")
        If infoOn Is Nothing Then
            _Filter.Information = False
        Else
            _Filter.Information = True
        End If
        warningOn = form("warning")
        If warningOn Is Nothing Then
            _Filter.Warnings = False
        Else
            _Filter.Warnings = True
        End If
        heartbeatOn = form("heartbeat")
        If heartbeatOn Is Nothing Then
            _Filter.Heartbeats = False
        Else
            _Filter.Heartbeats = True
        End If

        ' 'Event date range
        Dim tempDate As String
        Dim refDate As Date
        ' Dates change only when both fields are posted, both parse, and both pass ValidEventDate.
        ' The earlier date becomes EarliestDate and the later one plus a day becomes LatestDate,
        ' both converted to UTC. Example: start day 12 and end day 10 are swapped, giving day 10
        ' at 00:00 and day 13 at 00:00. Any failure leaves both filter dates unchanged and sets an
        ' error naming the rejected text.
        If form("startDate") IsNot Nothing AndAlso form("endDate") IsNot Nothing Then
            tempDate = form("startDate")
            refDate = ViewerSettings.DefaultFilter.EarliestDate
            ' Parsed with DefaultCulture, the culture the form's dates were written in.
            If DateTime.TryParse(tempDate, LogSettings.DefaultCulture, System.Globalization.DateTimeStyles.None, refDate) Then
                If ValidEventDate(refDate) Then
                    Dim refDate2 As Date = ViewerSettings.DefaultFilter.LatestDate
                    tempDate = form("endDate")
                    If DateTime.TryParse(tempDate, LogSettings.DefaultCulture, System.Globalization.DateTimeStyles.None, refDate2) Then
                        If ValidEventDate(refDate2) Then
                            ' Both dates are vaild, store them to the filter according to their position (less or greater).
                            If refDate <= refDate2 Then
                                _Filter.EarliestDate() = DisplayToUtcDate(refDate)
                                _Filter.LatestDate() = DisplayToUtcDate(refDate2).AddDays(1)
                            Else
                                _Filter.EarliestDate() = DisplayToUtcDate(refDate2)
                                _Filter.LatestDate() = DisplayToUtcDate(refDate).AddDays(1)
                            End If
                        Else
                            ' The end-date text is HTML-encoded because RenderInformationMessage
                            ' writes message text as it is.
                            message = New InformationMessage(MessageTypes.ErrorMessage, RSManager.GetTextResource("ViewerErrorNotValidDate").Replace("{0}", HtmlEncode(tempDate)), 0)
                        End If
                    Else
                        message = New InformationMessage(MessageTypes.ErrorMessage, RSManager.GetTextResource("ViewerErrorNotValidDate").Replace("{0}", HtmlEncode(tempDate)), 0)
                    End If
                Else
                    ' These two report the start-date text instead, since the end date was never
                    ' reached.
                    message = New InformationMessage(MessageTypes.ErrorMessage, RSManager.GetTextResource("ViewerErrorNotValidDate").Replace("{0}", HtmlEncode(CStr(form("startDate")))), 0)
                End If
            Else
                message = New InformationMessage(MessageTypes.ErrorMessage, RSManager.GetTextResource("ViewerErrorNotValidDate").Replace("{0}", HtmlEncode(CStr(form("startDate")))), 0)
            End If
        End If

        ' Text filter option.
        Dim tempInt As Integer
        Dim tmpValue As String
        tmpValue = form("filterTypes")
        If tmpValue IsNot Nothing Then
            tempInt = CInt(ViewerSettings.DefaultFilter.TextOption)
            ' The parsed number is cast straight to TextFilterOptions, matching the option values
            ' written by RenderFilterContainer.
            If Integer.TryParse(tmpValue, tempInt) Then
                _Filter.TextOption() = CType(tempInt, TextFilterOptions)
            End If
        End If

        ' Match type.
        Dim filterType As String
        Dim idx As Int32
        Dim filterID As Int32

        filterType = form("filterMatch")
        filterID = 0
        If filterType IsNot Nothing Then
            If Int32.TryParse(filterType, filterID) Then
                ' 0 means "does not match"; any other number means "matches".
                If filterID = 0 Then
                    _Filter.TextIsMatch() = False
                Else
                    _Filter.TextIsMatch() = True
                End If
            End If
        End If

        ' Text to search for
        Dim tempText As String
        tempText = form("filterText")
        ' Stored as posted, so an empty box clears the search text.
        If tempText IsNot Nothing Then _Filter.SearchString() = tempText

        ' Regex
        Dim regexIsEnabled As String
        regexIsEnabled = form("isRegex")
        If regexIsEnabled Is Nothing Then
            _Filter.IsRegex = False
        Else
            _Filter.IsRegex = True
        End If

        ' Sorting options
        Dim sortType As String
        sortType = form("sortTypes")
        If sortType IsNot Nothing Then
            idx = 0
            ' Direction is read only together with a valid sort field; a missing sortAscending
            ' checkbox then means descending.
            If Int32.TryParse(sortType, idx) Then
                _Filter.SortBy() = CType(idx, EventSortOption)
                ' Ascending or descending.
                If form("sortAscending") Is Nothing Then
                    _Filter.SortAscending() = False
                Else
                    _Filter.SortAscending() = True
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Gets string text representation of the event time.
    ''' </summary>
    ''' <param name="eventTime"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function TimeSinceEventString(ByVal eventTime As Date) As String
        ' Treats eventTime as UTC by comparing it with UtcNow. Anything older than one calendar
        ' month gets the month text. Otherwise VB Case ranges are inclusive and tested in order:
        ' under 1 minute (future times included), up to 60 minutes, up to 100 minutes as one hour,
        ' up to 1440 minutes as hours, and beyond that whole calendar days.
        Dim sinceText As String = String.Empty
        Dim NowTime As Date = Date.UtcNow
        ' Months condition
        If eventTime < NowTime.AddMonths(-1) Then
            sinceText = RSManager.GetTextResource("OneMonthPlusText")
        Else
            Dim elapsed As TimeSpan = NowTime.Subtract(eventTime)
            ' Hours and minutes condition
            Select Case elapsed.TotalMinutes
                Case Is < 1
                    sinceText = RSManager.GetTextResource("SingleMinuteText")
                Case 1 To 60
                    ' "##" rounds to a whole number with no leading zero. Example: 45.6 minutes
                    ' prints 46, and exactly 60 minutes still falls in this case because the
                    ' ranges are checked in order.
                    sinceText = RSManager.GetTextResource("MultiMinuteText").Replace("{0}", elapsed.TotalMinutes.ToString("##", LogSettings.DefaultCulture))
                Case 60 To 100
                    ' Between 60 and 100 minutes TotalHours is printed rounded, so 90 minutes (1.5
                    ' hours) prints "2".
                    sinceText = RSManager.GetTextResource("SingleHourText").Replace("{0}", (elapsed.TotalHours).ToString("##", LogSettings.DefaultCulture))
                Case 100 To 1440
                    sinceText = RSManager.GetTextResource("MultiHourText").Replace("{0}", elapsed.TotalHours.ToString("##", LogSettings.DefaultCulture))
                Case Else
                    ' Days condition
                    Dim totalDays As Int32
                    ' Days are counted between calendar dates, not from elapsed time. Example: an
                    ' event at 23:00 with now at 06:00 two dates later (31 hours) counts as 2
                    ' days.
                    totalDays = CInt(Int(NowTime.Date.Subtract(eventTime.Date).TotalDays))
                    Select Case totalDays
                        Case 1
                            sinceText = RSManager.GetTextResource("SingleDayText")
                        Case Else
                            sinceText = RSManager.GetTextResource("MultiDayText").Replace("{0}", totalDays.ToString("##", LogSettings.DefaultCulture))
                    End Select
            End Select
        End If
        Return sinceText
    End Function

    ''' <summary>
    ''' Recursively turns an XML element into HTML controls appended to hElement, which it returns.
    ''' An element whose first child is text becomes a name paragraph (class h) and a value
    ''' paragraph (class v). Any other element gets a heading when level is above 2 (h3 with class
    ''' collapse at 3, h&lt;level&gt; beyond), and its child elements are processed one level
    ''' deeper, capped at 4. Elements with no children add nothing. Example from level 2: the root
    ''' has no heading, its children get h3, and anything deeper gets h4.
    ''' </summary>
    Private Function XmlToText(ByVal xElement As XmlElement, ByVal hElement As HtmlGenericControl, ByVal level As Int32) As HtmlGenericControl
        Dim xContainer As XmlNode
        Dim NodeList As XmlNodeList
        Dim innerPara As HtmlGenericControl
        Dim dynamicHeader As String

        xContainer = xElement.FirstChild

        If Not xContainer Is Nothing Then
            ' Is normal or null node type
            If xContainer.NodeType <> XmlNodeType.Text Then
                ' Only create paragraph header when container is an element
                If level > 2 Then
                    If level = 3 Then
                        innerPara = New HtmlGenericControl("h3")
                        innerPara.Attributes.Add("class", "collapse")
                        innerPara.InnerHtml = xElement.Name
                        ' Assign div child nodes to control
                        hElement.Controls.Add(innerPara)
                    Else
                        dynamicHeader = "h" & level.ToString(LogSettings.DefaultCulture)
                        hElement.Controls.Add(CreateControl(dynamicHeader, String.Empty, HttpContext.Current.Server.HtmlEncode(xElement.Name)))
                    End If
                End If

                If level < 4 Then
                    level += 1
                End If

                NodeList = xElement.ChildNodes
                For Each ChildNode As XmlNode In NodeList
                    If ChildNode.NodeType = XmlNodeType.Element Then
                        XmlToText(CType(ChildNode, XmlElement), hElement, level)
                    End If
                Next
            Else
                ' Render only from the parent of this node and terminate recursion
                hElement.Controls.Add(CreateControl("p", "h", HttpContext.Current.Server.HtmlEncode(xElement.Name)))
                ' Only the first child's text is shown, HTML-encoded; further children of such an
                ' element are not rendered.
                hElement.Controls.Add(CreateControl("p", "v", HttpContext.Current.Server.HtmlEncode(xContainer.InnerText)))
            End If
        End If

        Return hElement
    End Function

    ''' <summary>
    ''' Writes a clickable h3 for a collapsible section, with the section's current state as its
    ''' class. "collapse" passes "expand" and "hide" to the client toggle; any other state passes
    ''' "collapse" and "view".
    ''' </summary>
    Private Shared Sub RenderToggleHeader(ByVal writer As HtmlTextWriter, ByVal name As String, ByVal className As String, ByVal title As String, ByVal sectionName As String, ByVal text As String)
        writer.AddAttribute("title", title)
        writer.AddAttribute("id", name)
        writer.AddAttribute("class", className)
        If className = "collapse" Then
            writer.AddAttribute("onclick", "return Spotafault_ToggleSection(this, """ & sectionName & """, ""expand"", ""hide"");")
        Else
            writer.AddAttribute("onclick", "return Spotafault_ToggleSection(this, """ & sectionName & """, ""collapse"", ""view"");")
        End If
        writer.RenderBeginTag(HtmlTextWriterTag.H3)
        writer.Write(text)
        writer.RenderEndTag()
    End Sub

#End Region

#Region "System.Web.IHttpHandler Members"

    ''' <summary>
    ''' The entry point for each request. It refuses viewers with no authentication type, then
    ''' builds the filter. On POST it reads commands from the form: the cookieless filter, page
    ''' state, item, export, info, delete and clear commands by trust level, then one filter
    ''' command. Otherwise it reads Ajax, details, export and RSS requests from the query string.
    ''' Clear and delete run next, the event collection is loaded for the final filter, and the
    ''' Select on _PageViewType produces the response.
    ''' </summary>
    Friend Sub ProcessRequest(ByVal context As System.Web.HttpContext) Implements System.Web.IHttpHandler.ProcessRequest
        Dim isCleared As Boolean
        Dim renderFilterBoxState As String
        Dim renderEventListState As String
        Dim message As InformationMessage = Nothing
        Dim clientScript As ClientScriptManager
        Dim pageTitle As String
        Dim infoPageType As InfoPageTypes = InfoPageTypes.None
        Dim isDeleted As Boolean
        ' Capture staritng page time for processing.
        _StartProcessPage = Now
        _CurrentViewer = CurrentLogViewer()

        ' If the request isn't authorized, clear the response and add an error code.
        ' ASP.NET will handle the rest of general authentication.
        If _CurrentViewer.UserType = AuthenticationType.None Then
            ' Unauthenticated requests get status 401 and the response is ended before any filter
            ' or output work.
            context.Response.StatusCode = 401
            context.Response.StatusDescription = "Authorization Required"
            context.Response.End()
            Exit Sub
        End If

        isCleared = False
        renderEventListState = "collapse"
        Dim id As String = String.Empty

        CreateFilter(context, False)

        ' RenderFilters sets the initial filter-box state: "collapse" shows the box open and
        ' "expand" shows it closed, since the box gets class "hide" when its state is "expand". A
        ' valid posted pageState overrides this below.
        If _Filter.RenderFilters Then
            renderFilterBoxState = "collapse"
        Else
            renderFilterBoxState = "expand"
        End If

        ' Load page data if a commmand wants to post something to the server.
        If context.Request.HttpMethod.ToUpperInvariant = "POST" Then
            ' Process commands coming from forms.
            ' Get data for passed filter setup data etc.
            Dim form As Specialized.NameValueCollection
            form = context.Request.Form()

            ' Setup for usage based on whether the user is using cookies or not.
            If context.Request.Cookies(My.Resources.CookieName) Is Nothing Then
                ' When the post carries no filter cookie, the hidden settingsValue field written
                ' by RenderDocumentStart supplies the filter. Without that field, the defaults
                ' from CreateFilter stay.
                _IsCookieLess = True
                Dim testString As String
                testString = form("settingsValue")
                If testString IsNot Nothing Then
                    _Filter = New EventFilter(testString)
                End If
            End If

            ' Process commands coming from the page itself.
            Dim state As String = form("pageState")
            Dim stateRegex As Regex
            Dim stateItems As String()

            If state IsNot Nothing Then
                ' The state is used only when it matches the ValidPageStatus pattern. Its first
                ' two comma-separated parts become the filter-box and event-list states, so
                ' "expand,collapse" closes the filter box and opens the list.
                stateRegex = New Regex(My.Resources.ValidPageStatus)
                ' Only load the state if it is a valid state string.
                If stateRegex.IsMatch(state) Then
                    ' Split state items
                    stateItems = state.Split(","c)
                    If stateItems.Length > 0 Then
                        renderFilterBoxState = stateItems(0)
                    End If
                    If stateItems.Length > 1 Then
                        renderEventListState = stateItems(1)
                    End If
                End If
            End If
            ' All item commands need trust above Low, and only the first of itemDetails,
            ' itemExport and listExportItems present in the form is used.
            If _CurrentViewer.TrustLevel > TrustLevels.Low Then
                If form("itemDetails") IsNot Nothing Then
                    Dim temp As String = form("itemDetails")
                    If temp IsNot Nothing Then
                        ' An invalid details id is ignored: id stays empty and the list page
                        ' renders.
                        If ValidateID(temp) <> New Guid() Then
                            id = temp
                        End If
                    End If
                ElseIf form("itemExport") IsNot Nothing Then
                    Dim temp As String = form("itemExport")
                    If temp IsNot Nothing Then
                        Try
                            ' Round-tripping through Guid normalises the id to the lowercase
                            ' hyphenated form. On a bad value the error is recorded, but the
                            ' export page type is still set, so EventXmlDocument then writes its
                            ' not-found document for the empty id.
                            id = New Guid(temp).ToString()
                        Catch ex As FormatException
                            ' Display an error and clear the itemID so nothing bad happens with an invalid ID.
                            id = String.Empty
                            message = New InformationMessage(MessageTypes.ErrorMessage, RSManager.GetTextResource("ViewerErrorNotValidID"), 0)
                        End Try
                        ' Override mode to render as an Xml document version of the same information for export.
                        _PageViewType = ViewerPageTypes.SingleEventExport
                    End If
                ElseIf form("listExportItems") IsNot Nothing Then
                    _PageViewType = ViewerPageTypes.ExportEventView
                End If
                ' Information, log-target tests, single delete and full clear are for High trust
                ' only, and only the first of these present in the form is acted on.
                If _CurrentViewer.TrustLevel = TrustLevels.High Then
                    ' The user is authorized to request the information page specifically.
                    If form("getInformation") IsNot Nothing Then
                        infoPageType = InfoPageTypes.InfoOnly
                    ElseIf form("testLogTargets") IsNot Nothing Then
                        infoPageType = InfoPageTypes.TestLogTargets
                    ElseIf form("itemDelete") IsNot Nothing Then
                        Dim temp As String = form("itemDelete")
                        If temp IsNot Nothing Then
                            Try
                                ' A valid id is marked for deletion, which runs after the form has
                                ' been read. The page type goes back to the list view, so the list
                                ' renders once the item is gone.
                                id = New Guid(temp).ToString()
                                isDeleted = True
                            Catch ex As FormatException
                                ' Display an error and clear the itemID so nothing bad happens with an invalid ID.
                                id = String.Empty
                                message = New InformationMessage(MessageTypes.ErrorMessage, RSManager.GetTextResource("ViewerErrorNotValidID"), 0)
                                isDeleted = False
                            End Try
                            ' The client goes to the item details and then to delete the item to a dedicated page.
                            ' So show the default page with the item present state is not set.
                            _PageViewType = ViewerPageTypes.EventListView
                        End If
                    ElseIf form("listClearItems") IsNot Nothing Then
                        ' The clear itself runs later, after the filter commands, using the filter
                        ' as finally set for this request.
                        isCleared = True
                    End If
                End If
            End If

            ' Filter reset
            If form("filterClose") IsNot Nothing Then
                ' Only clode the filter box when asked to reset, keep the eventlist as it is (may be expanded or collapsed).
                _Filter.RenderFilters = False
            ElseIf form("filterReset") IsNot Nothing Then
                ' Setup a filter from scratch
                CreateFilter(context, True)
                ' Render the filters so the user can alter them if required.
                _Filter.RenderFilters = True
            ElseIf form("filterDisplay") IsNot Nothing Then
                ' Modify the filter values here.
                SetPropertyValues(form, message)
                ' Reset the display settings for filtering.
                _Filter.RenderFilters = True
                ' Applying the filter form keeps the filter box open and returns to the list view.
                _PageViewType = ViewerPageTypes.EventListView
            ElseIf form("filterView") IsNot Nothing Then
                ' filterView toggles the filter box. When opening it, the state is forced to
                ' "collapse" so the box shows expanded whatever pageState said.
                If _Filter.RenderFilters Then
                    ' If filter(s) was open, turn close them.
                    _Filter.RenderFilters = False
                Else
                    ' switched.
                    _Filter.RenderFilters = True
                    renderFilterBoxState = "collapse"
                End If
                ' Pagination requires paging object as integer.
            ElseIf form("pageIndex") IsNot Nothing Then
                Dim pageIndex As String = form("pageIndex")
                ' Passing the PageIndex property ByRef makes VB copy TryParse's result back, so a
                ' non-numeric value sets PageIndex to 0. A number is then stored minus one to turn
                ' the 1-based button value into an index; for example, button "3" gives PageIndex
                ' 2.
                If Integer.TryParse(pageIndex, _Filter.PageIndex()) Then
                    ' Correct the numbering system for log values.
                    _Filter.PageIndex() = Int32.Parse(form("pageIndex"), LogSettings.DefaultCulture) - 1
                    _PageViewType = ViewerPageTypes.EventListView
                End If
            End If
        Else
            ' Get data from the query string if the user is doing anything else with the page.
            Dim querystring As NameValueCollection
            ' Requests other than POST take their commands from the query string. Only the RSS
            ' request below is open to Low trust.
            querystring = context.Request.QueryString
            If Not 0 = querystring.Count Then
                If _CurrentViewer.TrustLevel > TrustLevels.Low Then
                    ' Is this page an Ajax call returning XML data?
                    Dim temp As String = querystring("a")
                    ' "a" asks for an Ajax XML answer. The mode is switched even when the id is
                    ' invalid, in which case id stays empty.
                    If temp IsNot Nothing Then
                        ' Override mode to render as valid Xml for Ajax calls.
                        _PageViewType = ViewerPageTypes.AjaxView
                        If ValidateID(temp) <> New Guid() Then
                            id = temp
                        End If
                    End If
                    temp = querystring("t")
                    ' "t" opens the details page for a valid id; an invalid one shows an error on
                    ' the list page.
                    If temp IsNot Nothing Then
                        Dim tempID As Guid = ValidateID(temp)
                        If tempID <> New Guid() Then
                            id = tempID.ToString
                        Else
                            message = New InformationMessage(MessageTypes.ErrorMessage, RSManager.GetTextResource("ViewerErrorNotValidID"), 0)
                            id = String.Empty
                        End If
                    End If
                    ' Get the item# section and call the relevant action.
                    temp = querystring("id")
                    ' "id" asks for a single-event XML download; an invalid value shows an error
                    ' instead. When several of these parameters are given, later ones override the
                    ' id set by earlier ones.
                    If temp IsNot Nothing Then
                        Dim tempID As Guid = ValidateID(temp)
                        If tempID <> New Guid() Then
                            _PageViewType = ViewerPageTypes.SingleEventExport
                            id = tempID.ToString
                        Else
                            message = New InformationMessage(MessageTypes.ErrorMessage, RSManager.GetTextResource("ViewerErrorNotValidID"), 0)
                            id = String.Empty
                        End If
                    End If
                    ' Check for export command (to be processed in the same fashion as selectable item export)
                    temp = querystring("x")
                    ' Only the text "true", in any case, requests the full export.
                    If temp IsNot Nothing Then
                        If temp.ToLower(LogSettings.DefaultCulture) = "true" Then
                            _PageViewType = ViewerPageTypes.ExportEventView
                        End If
                    End If
                End If
                ' Check for RSS reader requests (available to all visitors, but restricted in/output content based on login status)
                Dim rss As String = querystring("rss")
                ' Reached by any viewer who passed the UserType check, whatever the trust level;
                ' GetRssFeed limits the item links itself.
                If rss IsNot Nothing Then
                    If rss.ToLower(LogSettings.DefaultCulture) = "true" Then
                        Dim rssItems As Int16
                        ' Defaults to the configured page size. items is parsed as Int16, and a
                        ' failed parse sets rssItems to 0, so "items=abc" gives an empty feed
                        ' while "items=5" gives at most 5 entries.
                        rssItems = ViewerSettings.DefaultFilter.ItemsPerPage
                        If querystring("items") IsNot Nothing Then
                            Int16.TryParse(querystring("items"), rssItems)
                        End If
                        GetRssFeed(context, rssItems, _CurrentViewer)
                        ' The feed is the whole response, so no cookie is written and the event
                        ' collection is not loaded.
                        Exit Sub
                    End If
                End If
            End If
        End If

        ' ClearEventsFromLog and DeleteSingleEventFromLog return a count. A non-zero count
        ' replaces message with the success text, with the count as AffectedItems, and
        ' ClearFromCache is called before the collection is loaded below.
        If isCleared Then
            Dim logCollection As New EventCollection(_Filter)
            ' Trust is checked again here even though only High viewers can set isCleared; any
            ' lower level gets a permission error.
            If _CurrentViewer.TrustLevel = TrustLevels.High Then
                Dim counter As Int32
                counter = logCollection.ClearEventsFromLog(_CurrentViewer.TrustLevel, message)
                If counter Then
                    message = New InformationMessage(MessageTypes.InformationMessage, RSManager.GetTextResource("ViewerDeleteSuccessMultiple"), counter)
                    logCollection.ClearFromCache()
                End If
            Else
                ' Display error as user has an invalid trust level
                message = New InformationMessage(MessageTypes.ErrorMessage, RSManager.GetTextResource("ViewerErrorDeniedPermissions"), 0)
                id = String.Empty
            End If
        ElseIf isDeleted Then
            Dim logCollection As New EventCollection(_Filter)
            If _CurrentViewer.TrustLevel = TrustLevels.High Then
                Dim counter As Int32
                counter = logCollection.DeleteSingleEventFromLog(id, CBool(_CurrentViewer.TrustLevel), message)
                If counter Then
                    message = New InformationMessage(MessageTypes.InformationMessage, RSManager.GetTextResource("ViewerDeleteSuccessSingle"), counter)
                    logCollection.ClearFromCache()
                End If
            Else
                ' Display error as user has an invalid trust level
                message = New InformationMessage(MessageTypes.ErrorMessage, RSManager.GetTextResource("ViewerErrorDeniedPermissions"), 0)
            End If
            ' id is cleared after a delete attempt, so the list page renders instead of the
            ' deleted item's details.
            id = String.Empty
        End If
        ' Loaded after commands, clearing and deletion, because the collection is built from
        ' _Filter as it stands at this point.
        LoadEventCollection()

        ' Setup page structure and output.
        clientScript = New Page().ClientScript
        ' Dispatches on the requested output. The three non-HTML branches reset the page type to
        ' the list view, write the filter cookie and send XML; every other page type renders the
        ' HTML page. The ClientScriptManager comes from a new Page object and is used only for
        ' embedded resource URLs.
        Select Case _PageViewType
            Case ViewerPageTypes.ExportEventView
                _PageViewType = ViewerPageTypes.EventListView
                SetFilterCookie(context)
                ' Loads the whole filtered list for ExportEventLog, not just the page on screen.
                _ViewCollection = _EventCollection.FilteredEvents(message)
                ' specific page for export.
                ExportEventLog(context)
            Case ViewerPageTypes.SingleEventExport
                _PageViewType = ViewerPageTypes.EventListView
                SetFilterCookie(context)
                EventXmlDocument(context, id)
            Case ViewerPageTypes.AjaxView
                _PageViewType = ViewerPageTypes.EventListView
                SetFilterCookie(context)
                Dim eventXml As XmlDocument
                ' Get the ViewCollection
                _ViewCollection = _EventCollection.FilteredEvents(message)
                ' Only the single event's XML is sent back. The root is tagged type="details",
                ' with the localised Export text and, for High trust, Delete text attached as
                ' attributes.
                eventXml = _EventCollection.GetSingleEventFromLog(id, message)

                If eventXml IsNot Nothing Then
                    ' Change the current type indicator for the Code-behind div logic and render the item details to the user.
                    eventXml.DocumentElement.SetAttribute("type", "details")
                    If _CurrentViewer.TrustLevel = TrustLevels.High Then
                        eventXml.DocumentElement.SetAttribute("DeleteText", RSManager.GetTextResource("ViewerSingleItemDeleteTitle"))
                    End If
                    eventXml.DocumentElement.SetAttribute("ExportText", RSManager.GetTextResource("ViewerSingleItemExportTitle"))
                    ' With DetailedMessages on, EventMessage is cut at its first carriage return,
                    ' e.g. "first line" CR LF "second" keeps "first line". A message broken only
                    ' by line feeds stays whole.
                    If ViewerSettings.DetailedMessages Then
                        Dim lDetail As String
                        Dim xData As XmlNodeList
                        ' GetElementsByTagName gets ALL the elements of this type in any subdocument. Because we have control, we know that the element is a top level child of the
                        ' document element (custom XML only has one root).
                        xData = eventXml.GetElementsByTagName("EventMessage")
                        If xData.Count Then
                            ' Strip the message to its first line and set the inner string of the element as this message only.
                            lDetail = xData(0).InnerXml.Split(ControlChars.Cr)(0)
                            xData(0).InnerXml = lDetail
                        End If
                    End If
                Else
                    ' Display a warning if the ID is not found (it should always be found, but there may be cases with DB lag or corruption).
                    eventXml = CreateXmlDocument(True, "ErrorText")
                    ' A missing event still gets an XML answer: an ErrorText root marked
                    ' type="error" holding the not-found message with id and store name.
                    eventXml.DocumentElement.SetAttribute("type", "error")
                    eventXml.DocumentElement.InnerXml = RSManager.GetTextResource("ViewerEventLogItemNotFound").Replace("{0}", id).Replace("{1}", _Filter.StoreName)
                End If
                ' It is important to note the time to process the requested item.
                eventXml.DocumentElement.SetAttribute("processTime", Math.Ceiling(Now.Subtract(_StartProcessPage).TotalMilliseconds).ToString(LogSettings.DefaultCulture))
                ' Just before sending, processTime records the whole milliseconds since the
                ' request started.
                AjaxResponse(context, eventXml.OuterXml)
            Case Else ' All other pages (including Info and Details)
                '  ========================
                ' BUILD DETAILS AND VIEWS
                '  ========================
                SetFilterCookie(context)
                ' The HTML page needs the filtered list for the header menu, the list itself and
                ' the footer script.
                _ViewCollection = _EventCollection.FilteredEvents(message)
                pageTitle = String.Format(LogSettings.DefaultCulture, RSManager.GetTextResource("ViewerPageTitleText"), LogSettings.ApplicationName)
                ' Content is now ready for output, so start the gzip/deflate compression stream.
                CompressOutput()

                ' Set the queried item to null as pre-declaration.
                Dim queryItem As BasicEventInformation
                Dim itemDetailsXmlDoc As XmlDocument
                Dim ProcessedString As String
                Dim startDetailsHeader As String
                Dim pageStatus As String
                Dim htmlWriter As HtmlTextWriter

                ' Writes through Response.Output, so the text passes through the compression
                ' filter installed just before.
                htmlWriter = New HtmlTextWriter(context.Response.Output)
                ' The same "filterState,listState" form that ProcessRequest reads back from the
                ' posted pageState.
                pageStatus = renderFilterBoxState & "," & renderEventListState
                ' Start rendering visual items to the browser - header and main containDiv content.
                RenderDocumentStart(htmlWriter, pageTitle, clientScript, _CurrentViewer, infoPageType, pageStatus, id)
                queryItem = Nothing
                If id = String.Empty Then
                    RenderPageHead(htmlWriter, String.Empty, infoPageType)
                Else
                    ' The event's summary comes from the loaded collection. The header is rendered
                    ' the same way either way, and whether the event was found decides below
                    ' between the detail view and the not-found message.
                    queryItem = _EventCollection.GetSingleBaseEventDetails(id, message)
                    If queryItem IsNot Nothing Then
                        ' Item details are available from the cache.
                        RenderPageHead(htmlWriter, id, infoPageType)
                    Else
                        ' Item details not available from the cache
                        RenderPageHead(htmlWriter, id, infoPageType)
                    End If
                End If
                ' Mainoutput section - contains filters and content.
                htmlWriter.AddAttribute("id", "mainContent")
                htmlWriter.RenderBeginTag(HtmlTextWriterTag.Div)
                ' Configuration content or details page
                If infoPageType <> InfoPageTypes.None AndAlso _CurrentViewer.TrustLevel = TrustLevels.High Then
                    ' Info content also requires High trust here, and only High viewers can set
                    ' infoPageType.
                    htmlWriter.AddAttribute("id", "infoDetails")
                    htmlWriter.RenderBeginTag(HtmlTextWriterTag.Div)
                    htmlWriter.AddAttribute("id", "headerDetails")
                    htmlWriter.RenderBeginTag(HtmlTextWriterTag.Div)
                    htmlWriter.Write(RSManager.GetInfoPageResource("PageInfoHeader"))
                    htmlWriter.RenderEndTag()
                    Dim pageItem As New InfoPage()
                    htmlWriter.Write(pageItem.InfoPageXmlToHtml(infoPageType))
                    htmlWriter.RenderEndTag()
                    htmlWriter.RenderEndTag()
                ElseIf id = String.Empty Then
                    ' Filter setup
                    If _Filter.RenderFilters Then
                        ' The filter section appears only while RenderFilters is set. The
                        ' heading's class is its state, and the container gets "hide" for "expand"
                        ' and "view" otherwise.
                        RenderToggleHeader(htmlWriter, "filter", renderFilterBoxState, RSManager.GetTextResource("ViewerMoreOptionsTitle"), "filterContainer", RSManager.GetTextResource("ViewerMoreOptionsText"))
                        If renderFilterBoxState = "expand" Then
                            htmlWriter.AddAttribute("class", "hide")
                        Else
                            htmlWriter.AddAttribute("class", "view")
                        End If
                        htmlWriter.AddAttribute("id", "filterContainer")
                        htmlWriter.RenderBeginTag(HtmlTextWriterTag.Div)
                        RenderFilterContainer(htmlWriter, True)
                        htmlWriter.RenderEndTag()
                    End If

                    ' Base view - event list
                    RenderToggleHeader(htmlWriter, "toggleList", renderEventListState, RSManager.GetTextResource("ViewerEventListHeaderTitle"), "eventsContainer", RSManager.GetTextResource("ViewerEventListHeaderText"))
                    ' The event list uses the same state-to-class mapping as the filter section.
                    If renderEventListState = "expand" Then
                        htmlWriter.AddAttribute("class", "hide")
                    Else
                        htmlWriter.AddAttribute("class", "view")
                    End If
                    htmlWriter.AddAttribute("id", "eventsContainer")
                    htmlWriter.RenderBeginTag(HtmlTextWriterTag.Div)
                    RenderEventLogItems(htmlWriter)
                    htmlWriter.RenderEndTag()
                    ' Closes mainContent; the eventsContainer div was closed just above.
                    htmlWriter.RenderEndTag()
                Else
                    ' Item details.
                    htmlWriter.AddAttribute("id", "infoDetails")
                    htmlWriter.RenderBeginTag(HtmlTextWriterTag.Div)
                    If queryItem IsNot Nothing Then
                        ' The header placeholders are application, type, code, id and detail code.
                        startDetailsHeader = RSManager.GetTextResource("ViewerDetailsHeaderText").Replace("{0}", queryItem.ApplicationName).Replace("{1}", queryItem.EventType.ToString).Replace("{2}", CStr(queryItem.EventCode)).Replace("{3}", id).Replace("{4}", CStr(queryItem.EventDetailCode))
                        htmlWriter.AddAttribute("id", "headerDetails")
                        htmlWriter.RenderBeginTag(HtmlTextWriterTag.Div)
                        htmlWriter.Write(startDetailsHeader)
                        htmlWriter.RenderEndTag()
                        ' Process each node of data and render it into the details window as a series of H tags, all other data
                        ' gets filtered into a property value of the form PARA.h = data, PARA.v = data
                        itemDetailsXmlDoc = _EventCollection.GetSingleEventFromLog(id, message)
                        ' The same first-line trimming as in the Ajax answer, applied before the
                        ' XML is turned into HTML.
                        If ViewerSettings.DetailedMessages Then
                            Dim lDetail As String
                            Dim xData As XmlNodeList
                            ' GetElementsByTagName gets ALL the elements of this type in any subdocument. Because we have control, we know that the element is a top level child of the
                            ' document element (custom XML only has one root).
                            xData = itemDetailsXmlDoc.GetElementsByTagName("EventMessage")
                            If xData.Count Then
                                ' Strip the message to its first line and set the inner string of the element as this message only.
                                lDetail = xData(0).InnerXml.Split(ControlChars.Cr)(0)
                                xData(0).InnerXml = lDetail
                            End If
                        End If
                        ' Starting at level 2 gives the root no heading; its children get h3 and
                        ' deeper elements h4.
                        ProcessedString = LogDetailsAsHtml(itemDetailsXmlDoc, 2)
                        htmlWriter.Write(ProcessedString)
                    Else
                        ' Information sammary for update commands - the value in the message object informs the user on where the update was or was not successful.
                        Dim applicationText As String
                        applicationText = RSManager.GetTextResource("ViewerDetailsDefaultHeaderText")
                        htmlWriter.AddAttribute("id", "headerDetails")
                        htmlWriter.RenderBeginTag(HtmlTextWriterTag.Div)
                        htmlWriter.Write(applicationText)
                        htmlWriter.RenderEndTag()
                        ' Set the error message.
                        ' If a successful update occurred, the message should be set to the success condition, partial success still requires no action.
                        If message Is Nothing Then
                            ' When the event is missing and no earlier step left a message, a
                            ' not-found error naming the id and store is shown.
                            message = New InformationMessage(MessageTypes.ErrorMessage, RSManager.GetTextResource("ViewerEventLogItemNotFound").Replace("{0}", id).Replace("{1}", _Filter.StoreName), 0)
                        End If
                    End If
                    htmlWriter.RenderEndTag()   ' Closes infoDetails
                    htmlWriter.RenderEndTag()
                End If
                ' Any message, whether from commands, filtering or lookup, is shown after the main
                ' content.
                If message IsNot Nothing Then
                    RenderInformationMessage(htmlWriter, message)
                End If
                RenderDocumentEnd(htmlWriter, infoPageType, id)
                ' Flushes the buffered page text into the response; the compression filter
                ' finishes when the response completes.
                htmlWriter.Flush()

        End Select
    End Sub

#End Region

End Class
