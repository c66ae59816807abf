' Reads the application's XML settings and resource files, turns them into typed settings objects
' and string lookup tables, and keeps each result in HttpRuntime.Cache. The public Get*Settings
' methods return a cached object when one is present; otherwise they call a private Load*Settings
' method, which gets the document from SettingsXmlDocument, reads it through the small GetString,
' GetInt and GetBoolean parsers, and caches the result. Text lookups pass from GetTextResource or
' GetInfoPageResource through GetResource or GetInfoPage to LoadTextResources, which builds a
' Hashtable from the resource document's key elements. Every cache insert uses a file dependency,
' an absolute expiry in seconds taken from a cacheDuration value, and no sliding expiry, so either
' a change to the file or the timeout evicts the entry.
Imports System.Web
Imports System.Xml
Imports System.Xml.XPath
Imports System.Globalization
Imports System.Collections.Generic

''' <summary>
''' Provides common methods to manage access to static resources
''' including local xml files
''' </summary>
Friend NotInheritable Class RSManager

    ''' <summary>
    ''' Private, so the class cannot be created from outside. Its own methods still create throwaway
    ''' instances to pass as the source of the warning events they raise.
    ''' </summary>
    Private Sub New()
    End Sub


#Region "Public Methods"

    ''' <summary>
    ''' Returns the EmailSettings cached under cachekey, or builds, caches and returns a fresh one
    ''' when the entry is absent. The caller chooses the key, so if the key already holds another
    ''' type, DirectCast throws InvalidCastException.
    ''' </summary>
    Friend Shared Function GetEmailSettings(ByVal cachekey As String) As Settings.EmailSettings
        If HttpRuntime.Cache.Item(cachekey) Is Nothing Then
            Return LoadEmailSettings(cachekey)
        Else
            Return DirectCast(HttpRuntime.Cache.Item(cachekey), Settings.EmailSettings)
        End If
    End Function


    ''' <summary>
    ''' Same cache-or-load pattern as GetEmailSettings, calling LoadLogSettings on a miss.
    ''' </summary>
    Friend Shared Function GetLogSettings(ByVal cachekey As String) As Settings.LogSettings
        If HttpRuntime.Cache.Item(cachekey) Is Nothing Then
            Return LoadLogSettings(cachekey)
        Else
            Return DirectCast(HttpRuntime.Cache.Item(cachekey), Settings.LogSettings)
        End If
    End Function


    ''' <summary>
    ''' Looks up a string in the info-page table. An unknown key raises a warning CustomEvent whose
    ''' message is the resource-not-found text followed by the key, and returns the key itself, so
    ''' callers still get text they can display.
    ''' </summary>
    Friend Shared Function GetInfoPageResource(ByVal key As String) As String
        Dim resourceTable As Hashtable = GetInfoPage()
        If resourceTable.Item(key) Is Nothing Then
            Dim e As New CustomEvent(My.Resources.Resources.ResourceKeyNotFound & key, New RSManager, EventLogTypes.Warning, 3009, 0)
            e.Raise()
            Return key
        End If
        Return CType(resourceTable.Item(key), String)
    End Function


    ''' <summary>
    ''' Same lookup as GetInfoPageResource, but against the general table from GetResource. Keys
    ''' match by the Hashtable's default comparison, which is case-sensitive for strings.
    ''' </summary>
    Friend Shared Function GetTextResource(ByVal key As String) As String
        Dim resourceTable As Hashtable = GetResource()
        If resourceTable.Item(key) Is Nothing Then
            Dim e As New CustomEvent(My.Resources.Resources.ResourceKeyNotFound & key, New RSManager, EventLogTypes.Warning, 3009, 0)
            e.Raise()
            Return key
        End If
        Return CType(resourceTable.Item(key), String)
    End Function


    ''' <summary>
    ''' Same cache-or-load pattern as GetEmailSettings, calling LoadViewerSettings on a miss.
    ''' </summary>
    Friend Shared Function GetViewerSettings(ByVal cachekey As String) As Settings.ViewerSettings
        If HttpRuntime.Cache.Item(cachekey) Is Nothing Then
            Return LoadViewerSettings(cachekey)
        Else
            Return DirectCast(HttpRuntime.Cache.Item(cachekey), Settings.ViewerSettings)
        End If
    End Function


    ''' <summary>
    ''' Returns the infoPage section of the resources file as a document of its own, so its root
    ''' element is infoPage. If the file's root has no infoPage child, the whole file is returned
    ''' and nothing is cached.
    ''' </summary>
    Friend Shared Function InfoPageResourcesXmlDocument() As XmlDocument
        Dim cacheKey As String = My.Resources.InfoPageDocumentCacheName
        Dim xResources As XmlDocument = Nothing
        If HttpRuntime.Cache.Item(cacheKey) Is Nothing Then
            Dim resourcePath As String = Helper.PathInfo(PathInfoTypes.Resources)
            xResources = New XmlDocument
            xResources.Load(resourcePath)
            Dim sRoot As XmlElement = DirectCast(xResources.DocumentElement.SelectSingleNode("infoPage"), XmlElement)
            If sRoot Is Nothing Then
                Return xResources
            Else
                Dim sResources As New XmlDocument
                ' Copying the subtree through OuterXml gives a standalone document, so
                ' LoadTextResources can treat infoPage as DocumentElement and read its key
                ' children directly.
                sResources.LoadXml(sRoot.OuterXml)
                Dim iTime As Integer
                If sRoot.Attributes.ItemOf("cacheDuration") IsNot Nothing Then
                    ' cacheDuration is in seconds and is parsed with the invariant culture. For
                    ' example, cacheDuration="300" keeps the copy for five minutes unless the
                    ' resources file changes first. A missing, non-numeric, zero or negative value
                    ' leaves the document uncached, so the file is loaded again on every call.
                    If Int32.TryParse(sRoot.Attributes.ItemOf("cacheDuration").Value, NumberStyles.Integer, CultureInfo.InvariantCulture, iTime) Then
                        If iTime > 0 Then
                            HttpRuntime.Cache.Insert(cacheKey, sResources, New Caching.CacheDependency(Helper.PathInfo(PathInfoTypes.Resources)), Date.Now.AddSeconds(iTime), TimeSpan.Zero)
                        End If
                    End If
                End If
                Return sResources
            End If
        Else
            xResources = DirectCast(HttpRuntime.Cache.Item(cacheKey), XmlDocument)
            Return xResources
        End If
    End Function


    ''' <summary>
    ''' Same as InfoPageResourcesXmlDocument, but extracts the eventViewer section of the same
    ''' resources file and caches it under its own key, so the two sections expire independently.
    ''' </summary>
    Friend Shared Function ResourcesXmlDocument() As XmlDocument
        Dim cacheKey As String = My.Resources.ResourceDocumentCacheName
        Dim xResources As XmlDocument = Nothing
        If HttpRuntime.Cache.Item(cacheKey) Is Nothing Then
            Dim resourcePath As String = Helper.PathInfo(PathInfoTypes.Resources)
            xResources = New XmlDocument
            xResources.Load(resourcePath)

            Dim sRoot As XmlElement = DirectCast(xResources.DocumentElement.SelectSingleNode("eventViewer"), XmlElement)
            If sRoot Is Nothing Then
                Return xResources
            Else
                Dim sResources As New XmlDocument
                sResources.LoadXml(sRoot.OuterXml)
                Dim iTime As Integer
                If sRoot.Attributes.ItemOf("cacheDuration") IsNot Nothing Then
                    If Int32.TryParse(sRoot.Attributes.ItemOf("cacheDuration").Value, NumberStyles.Integer, CultureInfo.InvariantCulture, iTime) Then
                        If iTime > 0 Then
                            HttpRuntime.Cache.Insert(cacheKey, sResources, New Caching.CacheDependency(Helper.PathInfo(PathInfoTypes.Resources)), Date.Now.AddSeconds(iTime), TimeSpan.Zero)
                        End If
                    End If
                End If
                Return sResources
            End If
        Else
            xResources = DirectCast(HttpRuntime.Cache.Item(cacheKey), XmlDocument)
            Return xResources
        End If
    End Function


    ''' <summary>
    ''' Loads the whole settings file and caches it only when its root has a positive cacheDuration.
    ''' The Load*Settings methods read that same root attribute to set the expiry of their own cache
    ''' entries.
    ''' </summary>
    Friend Shared Function SettingsXmlDocument() As XmlDocument
        Dim cacheKey As String = My.Resources.SettingsDocumentCacheName
        Dim xSettings As XmlDocument = Nothing
        If HttpRuntime.Cache.Item(cacheKey) Is Nothing Then
            Dim settingsPath As String = Helper.PathInfo(PathInfoTypes.Settings)

            xSettings = New XmlDocument
            Try
                xSettings.Load(settingsPath)
            Catch e As System.UnauthorizedAccessException
                Return XmlUtilities.CreateXmlDocument(True, "Settings")
            End Try


            Dim sRoot As XmlElement = xSettings.DocumentElement
            Dim iTime As Integer
            If sRoot.Attributes.ItemOf("cacheDuration") IsNot Nothing Then
                If Int32.TryParse(sRoot.Attributes.ItemOf("cacheDuration").Value, NumberStyles.Integer, CultureInfo.InvariantCulture, iTime) Then
                    If iTime > 0 Then
                        HttpRuntime.Cache.Insert(cacheKey, xSettings, New Caching.CacheDependency(Helper.PathInfo(PathInfoTypes.Settings)), Date.Now.AddSeconds(iTime), TimeSpan.Zero)
                    End If
                End If
            End If
        Else
            xSettings = DirectCast(HttpRuntime.Cache.Item(cacheKey), XmlDocument)
        End If
        Return xSettings
    End Function


#End Region


#Region "Private Methods"

    ''' <summary>
    ''' Returns the info-page key table from the cache, building it through LoadTextResources on a
    ''' miss. The table is cached only when the infoPage element has a positive cacheDuration.
    ''' </summary>
    Private Shared Function GetInfoPage() As Hashtable
        Dim infoPage As Hashtable
        Dim cacheKey As String = My.Resources.InfoPageResourcesCacheName
        If HttpRuntime.Cache.Item(cacheKey) Is Nothing Then
            infoPage = LoadTextResources(cacheKey, PathInfoTypes.InfoPageDocument)
        Else
            infoPage = DirectCast(HttpRuntime.Cache.Item(cacheKey), Hashtable)
        End If
        Return infoPage
    End Function

    ''' <summary>
    ''' Same as GetInfoPage, but for the eventViewer key table under its own cache key.
    ''' </summary>
    Private Shared Function GetResource() As Hashtable
        Dim resources As Hashtable
        Dim cacheKey As String = My.Resources.TextResourcesCacheName
        If HttpRuntime.Cache.Item(cacheKey) Is Nothing Then
            resources = LoadTextResources(cacheKey, PathInfoTypes.Resources)
        Else
            resources = DirectCast(HttpRuntime.Cache.Item(cacheKey), Hashtable)
        End If
        Return resources
    End Function

    ''' <summary>
    ''' Collects the text of each Path child, but only when the element's enabled attribute parses
    ''' as true. A missing element, a missing attribute or enabled="false" each give an empty list.
    ''' Empty Path elements are skipped, but text that is only whitespace is kept unchanged.
    ''' </summary>
    Private Shared Function GetExternalPaths(ByVal root As XmlElement) As List(Of String)
        Dim externalPaths As New List(Of String)
        If root Is Nothing Then Return externalPaths
        Dim Enabled As Boolean = GetBoolean(root, "enabled", False)
        If Enabled Then
            Dim nodes As XmlNodeList = root.SelectNodes("Path")
            For Each node As XmlElement In nodes
                Dim path As String = GetString(node, String.Empty, String.Empty)
                If path <> String.Empty Then
                    externalPaths.Add(node.InnerText)
                End If
            Next
        End If
        Return externalPaths
    End Function

    ''' <summary>
    ''' Builds one MailAddress per Recipient child from the texts of its Address and Name children.
    ''' A missing Name gives an empty display name. An empty or malformed Address makes the
    ''' MailAddress constructor throw, and that exception is not caught here.
    ''' </summary>
    Private Shared Function GetEmailAddresses(ByVal root As XmlNode) As List(Of Net.Mail.MailAddress)
        Dim emailAddresses As New List(Of System.Net.Mail.MailAddress)
        If root Is Nothing Then Return emailAddresses

        Dim nodes As XmlNodeList = root.SelectNodes("Recipient")
        For Each node As XmlNode In nodes
            emailAddresses.Add(New System.Net.Mail.MailAddress( _
                                   GetString(node.SelectSingleNode("Address"), String.Empty, String.Empty), _
                                   GetString(node.SelectSingleNode("Name"), String.Empty, String.Empty)))
        Next
        Return emailAddresses
    End Function

    ''' <summary>
    ''' Reads the value attribute as the name of an EmailFormats member. Enum.IsDefined with a
    ''' string matches names exactly and case-sensitively, so "Html" is accepted, while "html" or a
    ''' numeric string falls back to defaultValue.
    ''' </summary>
    Private Shared Function GetEmailFormat(ByVal root As XmlNode, ByVal defaultValue As EmailFormats) As EmailFormats
        If root Is Nothing Then Return defaultValue
        Dim value As String = GetString(root, "value", String.Empty)
        If [Enum].IsDefined(GetType(EmailFormats), value) Then
            defaultValue = CType([Enum].Parse(GetType(EmailFormats), value), EmailFormats)
        End If
        Return defaultValue
    End Function

    ''' <summary>
    ''' Same name-matching rule as GetEmailFormat, applied to the trust attribute.
    ''' </summary>
    Private Shared Function GetTrustLevel(ByVal root As XmlNode, ByVal defaultValue As TrustLevels) As TrustLevels
        If root Is Nothing Then Return defaultValue
        Dim value As String = GetString(root, "trust", String.Empty)
        If [Enum].IsDefined(GetType(TrustLevels), value) Then
            defaultValue = CType([Enum].Parse(GetType(TrustLevels), value), TrustLevels)
        End If
        Return defaultValue
    End Function

    ''' <summary>
    ''' When License.Verified() returns False, the XML is ignored and an enabled list with no
    ''' entries is returned. Otherwise IsEnabled comes from the enabled attribute (default True).
    ''' Each Access child whose own enabled attribute is true adds an entry built from its type and
    ''' trust attributes, with its inner text as the token.
    ''' </summary>
    Private Shared Function GetViewersWithAccess(ByVal root As XmlElement) As ViewerAccessList
        Dim list As New ViewerAccessList
        If root Is Nothing Then Return list
        If License.Verified() Then
            list.IsEnabled = GetBoolean(root, "enabled", True)
            Dim nodes As XmlNodeList = root.SelectNodes("Access")
            For Each node As XmlNode In nodes
                Dim Enabled As Boolean = GetBoolean(node, "enabled", False)
                If Enabled Then
                    ' A missing or unrecognised trust attribute gives TrustLevels.Low, and a
                    ' missing or unrecognised type gives AuthenticationType.None.
                    Dim tl As TrustLevels = GetTrustLevel(node, TrustLevels.Low)
                    Dim iType As AuthenticationType = GetAuthenticationType(node, AuthenticationType.None)
                    Dim token As String = GetString(node, "", "")
                    Dim va As New ViewerAccess(iType, tl, token)
                    list.Add(va)
                End If
            Next
        Else
            list.IsEnabled = True
        End If
        Return list
    End Function

    ''' <summary>
    ''' Has no null check of its own, but GetString already returns the empty default for a null
    ''' node, and an empty string is never a defined member name, so defaultValue comes back.
    ''' </summary>
    Private Shared Function GetAuthenticationType(ByVal root As XmlNode, ByVal defaultValue As AuthenticationType) As AuthenticationType
        Dim value As String = GetString(root, "type", String.Empty)
        If [Enum].IsDefined(GetType(AuthenticationType), value) Then
            defaultValue = CType([Enum].Parse(GetType(AuthenticationType), value), AuthenticationType)
        End If
        Return defaultValue
    End Function

    ''' <summary>
    ''' root must not be Nothing, because the first SelectSingleNode call would throw
    ''' NullReferenceException; a settings file without EmailSettings/SmtpServer therefore makes
    ''' LoadEmailSettings fail. Port comes from the value attribute, defaults to 25 and drops its
    ''' sign, so -587 becomes 587.
    ''' </summary>
    Private Shared Function GetSmtpServer(ByVal root As XmlElement) As Settings.SmtpServer
        Dim server As String = GetString(root.SelectSingleNode("ServerAddress"), String.Empty, String.Empty)
        Dim port As Integer = GetInt(root.SelectSingleNode("Port"), "value", 25, True)
        Dim username As String = GetString(root.SelectSingleNode("Username"), String.Empty, String.Empty)
        Dim password As String = GetString(root.SelectSingleNode("Password"), String.Empty, String.Empty)
        Dim useSsl As Boolean = GetBoolean(root.SelectSingleNode("UseSsl"), "value", False)
        Return New Settings.SmtpServer(server, port, username, password, useSsl)
    End Function

    ''' <summary>
    ''' Builds EmailSettings from the EmailSettings section. The root cacheDuration (default 0, sign
    ''' dropped) sets the absolute expiry. With 0, the expiry equals the moment of insertion.
    ''' </summary>
    Private Shared Function LoadEmailSettings(ByVal cachekey As String) As Settings.EmailSettings
        Dim xSettings As XmlDocument = SettingsXmlDocument()
        Dim sRoot As XmlElement = xSettings.DocumentElement
        Dim cacheDuration As Integer = GetInt(sRoot, "cacheDuration", 0, True)
        ' The built-in attachment name is used only when the element is absent; an empty element
        ' gives an empty name.
        Dim attachmentName As String = GetString(sRoot.SelectSingleNode("EmailSettings/AttachmentName"), String.Empty, My.Resources.LoggerEmailAttachmentDefault)
        Dim emailBccRecipients As List(Of System.Net.Mail.MailAddress) = GetEmailAddresses(sRoot.SelectSingleNode("EmailSettings/EmailBcc"))
        Dim emailSubject As String = GetString(sRoot.SelectSingleNode("EmailSettings/EmailContent/Subject"), String.Empty, String.Empty)
        Dim emailHeader As String = GetString(sRoot.SelectSingleNode("EmailSettings/EmailContent/Header"), String.Empty, String.Empty)
        Dim emailRowTemplate As String = GetString(sRoot.SelectSingleNode("EmailSettings/EmailContent/ItemTemplate"), String.Empty, String.Empty)
        Dim emailFooter As String = GetString(sRoot.SelectSingleNode("EmailSettings/EmailContent/Footer"), String.Empty, String.Empty)
        Dim emailRecipients As List(Of System.Net.Mail.MailAddress) = GetEmailAddresses(sRoot.SelectSingleNode("EmailSettings/EmailRecipients"))
        ' An absent EmailSender/Address gives an empty string, which the MailAddress constructor
        ' rejects by throwing, so a sender address is needed for this method to succeed.
        Dim emailSender As New Net.Mail.MailAddress( _
                                GetString(sRoot.SelectSingleNode("EmailSettings/EmailSender/Address"), String.Empty, String.Empty), _
                                GetString(sRoot.SelectSingleNode("EmailSettings/EmailSender/Name"), String.Empty, String.Empty))
        ' An absent or unrecognised EmailFormat value selects Html.
        Dim emailFormat As EmailFormats = GetEmailFormat(sRoot.SelectSingleNode("EmailSettings/EmailFormat"), EmailFormats.Html)
        Dim smtpServer As Settings.SmtpServer = GetSmtpServer(DirectCast(sRoot.SelectSingleNode("EmailSettings/SmtpServer"), XmlElement))
        Dim email As New Settings.EmailSettings( _
                                attachmentName, emailBccRecipients, emailSubject, emailHeader, emailFooter, emailRecipients, _
                                emailSender, smtpServer, emailFormat, emailRowTemplate)
        HttpRuntime.Cache.Insert(cachekey, email, New Caching.CacheDependency(Helper.PathInfo(PathInfoTypes.Settings)), Date.Now.AddSeconds(cacheDuration), TimeSpan.Zero)
        Return email
    End Function

    ''' <summary>
    ''' Builds LogSettings from GeneralSettings and EventLogging, caching it with the root
    ''' cacheDuration and the settings-file dependency, the same way LoadEmailSettings does.
    ''' </summary>
    Private Shared Function LoadLogSettings(ByVal cachekey As String) As Settings.LogSettings
        Dim xSettings As XmlDocument = SettingsXmlDocument()
        Dim cacheDuration As Integer
        Dim sRoot As XmlElement = xSettings.DocumentElement
        cacheDuration = GetInt(sRoot, "cacheDuration", 0, True)
        Dim attachment As Boolean = False, async As Boolean = False
        ' The top-level attachment and async flags come only from the first ToEmail target; when
        ' there is none, both stay False. GetLogTargets also reads these attributes for each
        ' target.
        Dim emailNode As XmlNode = sRoot.SelectSingleNode("EventLogging/LogTargets/Target[@type='ToEmail']")
        If emailNode IsNot Nothing Then
            attachment = GetBoolean(emailNode, "attachment", False)
            async = GetBoolean(emailNode, "async", False)
        End If

        Dim appName As String = GetString(sRoot.SelectSingleNode("GeneralSettings/ApplicationName"), String.Empty, My.Resources.ApplicationDefaultName)
        ' An absent DefaultCulture uses the built-in default culture name; GetCulture handles
        ' names it cannot resolve.
        Dim defaultCulture As CultureInfo = GetCulture(sRoot.SelectSingleNode("GeneralSettings/DefaultCulture"), My.Resources.EventViewerDefaultCulture)
        Dim debugDisable As Boolean = GetBoolean(sRoot.SelectSingleNode("GeneralSettings/DisableWhenDebug"), "value", False)
        ' GetEventTypeProfiles receives LogDetails/EventTypes but looks up profile names from that
        ' element's parent.
        Dim eventTypeProfiles As List(Of EventTypeLogProfile) = GetEventTypeProfiles(DirectCast(sRoot.SelectSingleNode("EventLogging/LogDetails/EventTypes"), XmlElement))
        ' The sizes default to 2048 and 8192 when the element or its value attribute is missing or
        ' non-numeric, and negative values are made positive.
        Dim maxMessage As Integer = GetInt(sRoot.SelectSingleNode("EventLogging/MaxEventMessageSize"), "value", 2048, True)
        Dim maxXml As Integer = GetInt(sRoot.SelectSingleNode("EventLogging/MaxEventXmlSize"), "value", 8192, True)
        Dim logTargetCollection As List(Of LogTarget) = GetLogTargets(DirectCast(sRoot.SelectSingleNode("EventLogging/LogTargets"), XmlElement))
        ' If several ToMSSQL targets exist, SelectSingleNode takes the first in document order.
        Dim mssqlNode As XmlNode = sRoot.SelectSingleNode("EventLogging/LogTargets/Target[@type='ToMSSQL']")
        Dim mssqlConnectionString As String = String.Empty
        If mssqlNode IsNot Nothing Then mssqlConnectionString = GetString(mssqlNode, "connectionString", String.Empty)
        ' Filtering defaults to LogEvents unless the LogFilters element is enabled and names
        ' another default action.
        Dim iFilters As LogFilters = GetLogFilters(DirectCast(sRoot.SelectSingleNode("EventLogging/LogFilters"), XmlElement), LogFiltersDefaultActions.LogEvents)
        ' The offset is in minutes and clamped by GetTimeOffset; for example,
        ' minutesFromUTC="-300" becomes a TimeSpan of minus five hours. The enabled attribute is
        ' read separately on the next line and passed alongside it.
        Dim timeOffset As TimeSpan = TimeSpan.FromMinutes(GetTimeOffset(sRoot.SelectSingleNode("GeneralSettings/TimeOffset"), "minutesFromUTC", 0))
        Dim enableOffset As Boolean = GetBoolean(sRoot.SelectSingleNode("GeneralSettings/TimeOffset"), "enabled", False)
        Dim logSettings As New Settings.LogSettings( _
                    appName, defaultCulture, debugDisable, eventTypeProfiles, maxMessage, maxXml, logTargetCollection, _
                    mssqlConnectionString, attachment, iFilters, timeOffset, enableOffset, async, cacheDuration)
        HttpRuntime.Cache.Insert(cachekey, logSettings, New Caching.CacheDependency(Helper.PathInfo(PathInfoTypes.Settings)), Date.Now.AddSeconds(cacheDuration), TimeSpan.Zero)
        Return logSettings
    End Function

    ''' <summary>
    ''' Builds ViewerSettings from the EventViewer section, including the default EventFilter. It is
    ''' cached with the same duration and dependency as the other settings objects.
    ''' </summary>
    Private Shared Function LoadViewerSettings(ByVal cachekey As String) As Settings.ViewerSettings
        Dim xSettings As XmlDocument = SettingsXmlDocument()
        Dim sRoot As XmlElement = xSettings.DocumentElement
        Dim cacheDuration As Integer = GetInt(sRoot, "cacheDuration", 0, True)
        Dim ExternalCssPaths As List(Of String) = GetExternalPaths(DirectCast(sRoot.SelectSingleNode("EventViewer/ExternalCssPaths"), XmlElement))
        Dim ExternalScriptPaths As List(Of String) = GetExternalPaths(DirectCast(sRoot.SelectSingleNode("EventViewer/ExternalScriptPaths"), XmlElement))
        Dim viewers As ViewerAccessList = GetViewersWithAccess(DirectCast(sRoot.SelectSingleNode("EventViewer/AccessList"), XmlElement))
        Dim detailedMessages As Boolean = GetBoolean(sRoot.SelectSingleNode("EventViewer/DefaultFilter/DetailedEventMessages"), "value", True)
        ' timeOut keeps its sign, defaults to 5000 and is clamped to the range -1 to 1000000; for
        ' example, -50 becomes -1 and 2000000 becomes 1000000.
        Dim autoclosePanels As Integer = Math.Min(Math.Max(GetInt(sRoot.SelectSingleNode("EventViewer/AutoCloseInfoBar"), "timeOut", 5000, False), -1), 1000000)
        Dim filter As New EventFilter
        ' Each event type is shown by default; only a view attribute that parses as false hides
        ' it.
        filter.Audits = GetBoolean(sRoot.SelectSingleNode("EventViewer/DefaultFilter/EventTypes/EventType[@name='Audit']"), "view", True)
        filter.Errors = GetBoolean(sRoot.SelectSingleNode("EventViewer/DefaultFilter/EventTypes/EventType[@name='Error']"), "view", True)
        filter.Heartbeats = GetBoolean(sRoot.SelectSingleNode("EventViewer/DefaultFilter/EventTypes/EventType[@name='Heartbeat']"), "view", True)
        filter.Information = GetBoolean(sRoot.SelectSingleNode("EventViewer/DefaultFilter/EventTypes/EventType[@name='Information']"), "view", True)
        filter.Warnings = GetBoolean(sRoot.SelectSingleNode("EventViewer/DefaultFilter/EventTypes/EventType[@name='Warning']"), "view", True)
        ' NumberOfDays defaults to 7 and drops its sign, so value="-30" and value="30" both set
        ' EarliestDate to thirty days before the current UTC time.
        filter.EarliestDate = Date.UtcNow().AddDays(0 - GetInt(sRoot.SelectSingleNode("EventViewer/DefaultFilter/NumberOfDays"), "value", 7, True))
        filter.IsRegex = GetBoolean(sRoot.SelectSingleNode("EventViewer/DefaultFilter/TextFilter"), "isRegex", False)
        filter.TextIsMatch = GetBoolean(sRoot.SelectSingleNode("EventViewer/DefaultFilter/TextFilter"), "isMatch", True)
        filter.ItemsPerPage = GetInt(sRoot.SelectSingleNode("EventViewer/DefaultFilter/ItemsPerPage"), "value", 25, True)
        ' The search text is the inner text of the same TextFilter element whose isRegex and
        ' isMatch attributes are read above.
        filter.SearchString = GetString(sRoot.SelectSingleNode("EventViewer/DefaultFilter/TextFilter"), String.Empty, String.Empty)
        filter.SortAscending = GetBoolean(sRoot.SelectSingleNode("EventViewer/DefaultFilter/SortBy"), "ascending", False)
        filter.SortBy = GetSortBy(sRoot.SelectSingleNode("EventViewer/DefaultFilter/SortBy"), EventSortOption.SortByDate)
        ' Store and TextOption both come from DefaultLogTargetView. Its value attribute picks the
        ' log target (default ToFile), and its search attribute picks the text option (default
        ' AllAvailable).
        filter.Store = GetDefaultTargetView(sRoot.SelectSingleNode("EventViewer/DefaultFilter/DefaultLogTargetView"), LogTargets.ToFile)
        filter.TextOption = GetDefaultTextFilterOption(sRoot.SelectSingleNode("EventViewer/DefaultFilter/DefaultLogTargetView"), TextFilterOptions.AllAvailable)
        filter.RenderFilters = GetBoolean(sRoot.SelectSingleNode("EventViewer/DefaultFilter/RenderFilterOptions"), "value", False)
        Dim viewerSettings As New Settings.ViewerSettings( _
                                cacheDuration, ExternalCssPaths, ExternalScriptPaths, _
                                filter, viewers, detailedMessages, autoclosePanels)
        HttpRuntime.Cache.Insert(cachekey, viewerSettings, New Caching.CacheDependency(Helper.PathInfo(PathInfoTypes.Settings)), Date.Now.AddSeconds(cacheDuration), TimeSpan.Zero)
        Return viewerSettings
    End Function

    ''' <summary>
    ''' Turns each Filter child whose type attribute names a LogFilterTypes member into a LogFilter,
    ''' using its inner text as the filter text. Children with a missing or unknown type are dropped
    ''' without notice. node must not be Nothing.
    ''' </summary>
    Private Shared Function GetFilters(ByVal node As XmlNode) As List(Of LogFilter)
        Dim Filters As New List(Of LogFilter)
        Dim fNodes As XmlNodeList = node.SelectNodes("Filter")
        For Each fNode As XmlNode In fNodes
            Dim fType As XmlAttribute = fNode.Attributes.ItemOf("type")
            If fType IsNot Nothing AndAlso [Enum].IsDefined(GetType(LogFilterTypes), fType.Value) Then
                Dim iType As LogFilterTypes = CType([Enum].Parse(GetType(LogFilterTypes), fType.Value), LogFilterTypes)
                ' All spaces are removed, so options="a, b" is passed on as "a,b".
                Dim options As String = GetString(fNode, "options", String.Empty).Replace(" ", String.Empty)
                Dim [filter] As New LogFilter(iType, fNode.InnerText, options)
                Filters.Add(filter)
            End If
        Next
        Return Filters
    End Function

    ''' <summary>
    ''' Returns the given action with an empty list unless the element exists and its enabled
    ''' attribute parses as true. Only then can defaultAction override the action and the Filter
    ''' children be read.
    ''' </summary>
    Private Shared Function GetLogFilters(ByVal root As XmlElement, ByVal action As LogFiltersDefaultActions) As LogFilters
        Dim filters As New LogFilters(action, New List(Of LogFilter))
        If root Is Nothing Then Return filters

        Dim enab As XmlAttribute = root.Attributes.ItemOf("enabled")
        Dim isTrue As Boolean = False
        If enab IsNot Nothing AndAlso Boolean.TryParse(enab.Value, isTrue) AndAlso isTrue Then
            Dim def As XmlAttribute = root.Attributes.ItemOf("defaultAction")
            If def IsNot Nothing AndAlso [Enum].IsDefined(GetType(LogFiltersDefaultActions), def.Value) Then
                action = CType([Enum].Parse(GetType(LogFiltersDefaultActions), def.Value), LogFiltersDefaultActions)
            End If
            filters = New LogFilters(action, GetFilters(root))
        End If
        Return filters
    End Function

    ''' <summary>
    ''' Creates one LogTarget per Target child whose type attribute names a LogTargets member.
    ''' Disabled targets are still added, with Enabled set to False; targets with a missing or
    ''' unknown type are skipped.
    ''' </summary>
    Private Shared Function GetLogTargets(ByVal root As XmlElement) As List(Of LogTarget)
        Dim Targets As New List(Of LogTarget)
        If root Is Nothing Then Return Targets

        Dim tNodes As XmlNodeList = root.SelectNodes("Target")
        For Each tNode As XmlNode In tNodes
            Dim atType As XmlAttribute = tNode.Attributes.ItemOf("type")
            If atType IsNot Nothing Then
                Dim sType As String = atType.Value
                If [Enum].IsDefined(GetType(LogTargets), sType) Then
                    Dim Enabled As Boolean = GetBoolean(tNode, "enabled", False)
                    ' maxItems defaults to 500 and drops its sign. expiry keeps its sign, but
                    ' anything below -1 is raised to -1, which is also its default; for example,
                    ' expiry="-10" becomes -1.
                    Dim maxItems As Integer = GetInt(tNode, "maxItems", 500, True)
                    Dim async As Boolean = GetBoolean(tNode, "async", False)
                    Dim attachment As Boolean = GetBoolean(tNode, "attachment", False)
                    Dim connectionString As String = GetString(tNode, "connectionString", "")
                    Dim expiry As Integer = Math.Max(GetInt(tNode, "expiry", -1, False), -1)
                    Targets.Add(New LogTarget(CType([Enum].Parse(GetType(LogTargets), sType), LogTargets), Enabled, maxItems, async, connectionString, attachment, expiry))
                End If
            End If
        Next
        Return Targets
    End Function

    ''' <summary>
    ''' Finds the profile element by putting profileName in place of {0} in the ProfileSettingsQuery
    ''' resource and evaluating the result relative to root. If nothing matches, the profile stays
    ''' at NoDetails.
    ''' </summary>
    Private Shared Function GetSingleProfile(ByVal root As XmlElement, ByVal eventName As EventLogTypes, ByVal profileName As String) As EventTypeLogProfile
        Dim profileRef As XmlElement = DirectCast(root.SelectSingleNode(My.Resources.ProfileSettingsQuery.Replace("{0}", profileName)), XmlElement)
        Dim detail As EventLogDetail = EventLogDetail.NoDetails
        If profileRef IsNot Nothing Then
            Dim dNodes As XmlNodeList = profileRef.SelectNodes("Detail")
            For Each dNode As XmlNode In dNodes
                Dim atName As XmlAttribute = dNode.Attributes.ItemOf("name")
                Dim atEnabled As XmlAttribute = dNode.Attributes.ItemOf("enabled")
                Dim isTrue As Boolean = False
                If atEnabled IsNot Nothing AndAlso Boolean.TryParse(atEnabled.Value, isTrue) Then
                    If isTrue Then
                        ' An enabled Detail needs a name attribute, because atName is used here
                        ' without a null check.
                        Dim sType As String = atName.Value
                        If [Enum].IsDefined(GetType(EventLogDetail), sType) Then
                            Dim eld As EventLogDetail = CType([Enum].Parse(GetType(EventLogDetail), sType), EventLogDetail)
                            ' Each enabled detail whose name is an EventLogDetail member adds
                            ' its flags to the running total, which starts from NoDetails.
                            ' Details with a missing or non-boolean enabled attribute are
                            ' ignored.
                            detail = detail Or eld
                        End If
                    End If
                End If
            Next
        End If
        Return New EventTypeLogProfile(eventName, detail)
    End Function

    ''' <summary>
    ''' Produces one profile per EventType child that has a profile attribute and a name matching an
    ''' EventLogTypes member. Repeated names give repeated entries, kept in document order.
    ''' </summary>
    Private Shared Function GetEventTypeProfiles(ByVal root As XmlElement) As List(Of EventTypeLogProfile)
        Dim eventTypeProfiles As New List(Of EventTypeLogProfile)
        If (root Is Nothing) Then Return eventTypeProfiles

        Dim etNodes As XmlNodeList = root.SelectNodes("EventType")
        For Each etNode As XmlElement In etNodes
            Dim atName As XmlAttribute = etNode.Attributes.ItemOf("name")
            Dim atProfile As XmlAttribute = etNode.Attributes.ItemOf("profile")
            Dim tName As EventLogTypes
            If atName IsNot Nothing AndAlso atProfile IsNot Nothing AndAlso [Enum].IsDefined(GetType(EventLogTypes), atName.Value) Then
                tName = CType([Enum].Parse(GetType(EventLogTypes), atName.Value), EventLogTypes)
                ' Profiles are looked up from the parent of root (LogDetails, as called from
                ' LoadLogSettings), not from root itself.
                Dim profile As EventTypeLogProfile = GetSingleProfile(DirectCast(root.ParentNode, XmlElement), tName, atProfile.Value)
                eventTypeProfiles.Add(profile)
            End If
        Next
        Return eventTypeProfiles
    End Function

    ''' <summary>
    ''' Shared reader behind all the typed getters. A null node gives defaultValue, an empty xaName
    ''' selects the node's inner text, and any other name selects that attribute. A present but
    ''' empty attribute or element returns the empty string, not defaultValue.
    ''' </summary>
    Private Shared Function GetString(ByVal xNode As XmlNode, ByVal xaName As String, ByVal defaultValue As String) As String
        Dim rtnValue As String = defaultValue
        If xNode IsNot Nothing Then
            If xaName = String.Empty Then
                rtnValue = xNode.InnerText
            Else
                Dim a As XmlAttribute = xNode.Attributes.ItemOf(xaName)
                If a IsNot Nothing Then rtnValue = a.Value
            End If
        End If
        Return rtnValue
    End Function

    ''' <summary>
    ''' Parses minutes and clamps them to the range -720 to 780; for example, 900 becomes 780 and
    ''' -800 becomes -720. A missing or non-numeric value leaves 0, because TryParse sets its output
    ''' to zero when it fails.
    ''' </summary>
    Private Shared Function GetTimeOffset(ByVal xNode As XmlNode, ByVal xaName As String, ByVal defaultValue As Integer) As Integer
        Dim retVal As String = GetString(xNode, xaName, String.Empty)
        Int32.TryParse(retVal, defaultValue)
        defaultValue = Math.Min(defaultValue, 780)
        defaultValue = Math.Max(defaultValue, -720)
        Return defaultValue
    End Function

    ''' <summary>
    ''' Parses with the current culture and keeps defaultValue when parsing fails. With onlyPositive
    ''' the sign is dropped rather than the value rejected, so -30 becomes 30; Math.Abs throws
    ''' OverflowException for Int32.MinValue.
    ''' </summary>
    Private Shared Function GetInt(ByVal xNode As XmlNode, ByVal xaName As String, ByVal defaultValue As Integer, ByVal onlyPositive As Boolean) As Integer
        Dim retVal As String = GetString(xNode, xaName, String.Empty)
        Dim parsed As Integer
        If Int32.TryParse(retVal, parsed) Then defaultValue = parsed
        If onlyPositive Then Return Math.Abs(defaultValue)
        Return defaultValue
    End Function

    ''' <summary>
    ''' Boolean.TryParse accepts True or False in any letter case and ignores surrounding
    ''' whitespace. Values such as 1 or yes leave defaultValue.
    ''' </summary>
    Private Shared Function GetBoolean(ByVal xNode As XmlNode, ByVal xaName As String, ByVal defaultValue As Boolean) As Boolean
        Dim retVal As String = GetString(xNode, xaName, String.Empty)
        Dim parsed As Boolean
        If Boolean.TryParse(retVal, parsed) Then defaultValue = parsed
        Return defaultValue
    End Function

    ''' <summary>
    ''' Uses the value attribute, or defaultName when the node or attribute is absent. A name the
    ''' runtime rejects falls back to the current thread culture, and an empty value gives the
    ''' invariant culture.
    ''' </summary>
    Private Shared Function GetCulture(ByVal xNode As XmlNode, ByVal defaultName As String) As CultureInfo
        Dim cultureName As String = GetString(xNode, "value", defaultName)
        Try
            Return New CultureInfo(cultureName)
        Catch e As ArgumentNullException
            Return CultureInfo.CurrentCulture
        Catch e As System.ArgumentException
            Return CultureInfo.CurrentCulture
        End Try
    End Function

    ''' <summary>
    ''' Builds a name-to-text table from the key children of the info-page or event-viewer
    ''' document's root. A repeated name keeps the text of the last such element, and every key
    ''' element needs a name attribute. The table is cached, with a dependency on the file for
    ''' docType, only when that root has a positive cacheDuration.
    ''' </summary>
    Private Shared Function LoadTextResources(ByVal cacheKey As String, ByVal docType As PathInfoTypes) As Hashtable
        Dim xResources As XmlDocument = Nothing
        If docType = PathInfoTypes.InfoPageDocument Then
            xResources = InfoPageResourcesXmlDocument()
        Else
            xResources = ResourcesXmlDocument()
        End If

        Dim sRoot As XmlElement = xResources.DocumentElement
        Dim resourceTable As New Hashtable
        If sRoot IsNot Nothing Then
            Dim keys As XmlNodeList = sRoot.SelectNodes("key")
            For Each aKey As XmlNode In keys
                resourceTable.Item(aKey.Attributes.ItemOf("name").Value) = aKey.InnerText
            Next

            Dim iTime As Integer
            If sRoot.Attributes.ItemOf("cacheDuration") IsNot Nothing Then
                If Int32.TryParse(sRoot.Attributes.ItemOf("cacheDuration").Value, NumberStyles.Integer, CultureInfo.InvariantCulture, iTime) Then
                    If iTime > 0 Then
                        HttpRuntime.Cache.Insert(cacheKey, resourceTable, New Caching.CacheDependency(Helper.PathInfo(docType)), Date.Now.AddSeconds(iTime), TimeSpan.Zero)
                    End If
                End If
            End If
        End If
        Return resourceTable
    End Function

    ''' <summary>
    ''' Reads the search attribute as a TextFilterOptions member name, with the same exact,
    ''' case-sensitive matching as the other enum readers.
    ''' </summary>
    Private Shared Function GetDefaultTextFilterOption(ByVal root As XmlNode, ByVal defaultValue As TextFilterOptions) As TextFilterOptions
        Dim value As String = GetString(root, "search", String.Empty)
        If [Enum].IsDefined(GetType(TextFilterOptions), value) Then
            defaultValue = CType([Enum].Parse(GetType(TextFilterOptions), value), TextFilterOptions)
        End If
        Return defaultValue
    End Function

    ''' <summary>
    ''' Reads the value attribute as a LogTargets member name and falls back to defaultValue when it
    ''' is absent or unrecognised.
    ''' </summary>
    Private Shared Function GetDefaultTargetView(ByVal xNode As XmlNode, ByVal defaultValue As LogTargets) As LogTargets
        Dim value As String = GetString(xNode, "value", String.Empty)
        If [Enum].IsDefined(GetType(LogTargets), value) Then
            defaultValue = CType([Enum].Parse(GetType(LogTargets), value), LogTargets)
        End If
        Return defaultValue
    End Function

    ''' <summary>
    ''' Reads the order attribute as an EventSortOption member name and falls back to defaultValue
    ''' when it is absent or unrecognised.
    ''' </summary>
    Private Shared Function GetSortBy(ByVal xNode As XmlNode, ByVal defaultValue As EventSortOption) As EventSortOption
        Dim value As String = GetString(xNode, "order", String.Empty)
        If [Enum].IsDefined(GetType(EventSortOption), value) Then
            defaultValue = CType([Enum].Parse(GetType(EventSortOption), value), EventSortOption)
        End If
        Return defaultValue
    End Function

#End Region


End Class
