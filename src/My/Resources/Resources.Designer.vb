Option Strict On
Option Explicit On


Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("SpotAFault.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Default Application Name.
        '''</summary>
        Friend ReadOnly Property ApplicationDefaultName() As String
            Get
                Return ResourceManager.GetString("ApplicationDefaultName", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to SpotAFault.
        '''</summary>
        Friend ReadOnly Property ApplicationRoot() As String
            Get
                Return ResourceManager.GetString("ApplicationRoot", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to txt.
        '''</summary>
        Friend ReadOnly Property AttachmentFileType() As String
            Get
                Return ResourceManager.GetString("AttachmentFileType", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to vi.autoclose.
        '''</summary>
        Friend ReadOnly Property AutoCloseInfoBar() As String
            Get
                Return ResourceManager.GetString("AutoCloseInfoBar", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to vi.buffereddropped.
        '''</summary>
        Friend ReadOnly Property BufferDroppedEvents() As String
            Get
                Return ResourceManager.GetString("BufferDroppedEvents", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to vi_l3xy.
        '''</summary>
        Friend ReadOnly Property CacheItemsPrefix() As String
            Get
                Return ResourceManager.GetString("CacheItemsPrefix", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to vi.cookie.
        '''</summary>
        Friend ReadOnly Property CookieName() As String
            Get
                Return ResourceManager.GetString("CookieName", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to CurrentLogTarget.
        '''</summary>
        Friend ReadOnly Property CurrentLogTargetCacheKey() As String
            Get
                Return ResourceManager.GetString("CurrentLogTargetCacheKey", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to vi_l4xy.
        '''</summary>
        Friend ReadOnly Property EmailSettingsCacheName() As String
            Get
                Return ResourceManager.GetString("EmailSettingsCacheName", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to vi_l5xy.
        '''</summary>
        Friend ReadOnly Property EventCollectionCacheName() As String
            Get
                Return ResourceManager.GetString("EventCollectionCacheName", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to vi_l6xy.
        '''</summary>
        Friend ReadOnly Property EventFilterCacheName() As String
            Get
                Return ResourceManager.GetString("EventFilterCacheName", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to vi_l7xy.
        '''</summary>
        Friend ReadOnly Property EventListCacheName() As String
            Get
                Return ResourceManager.GetString("EventListCacheName", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to vi: To further investigate the event, use the tools integrated in your web hosting control panel.
        '''</summary>
        Friend ReadOnly Property EventLogErrorComment() As String
            Get
                Return ResourceManager.GetString("EventLogErrorComment", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to vi_i.
        '''</summary>
        Friend ReadOnly Property EventLogEventIDTag() As String
            Get
                Return ResourceManager.GetString("EventLogEventIDTag", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to vi_msg.
        '''</summary>
        Friend ReadOnly Property EventLogInformation() As String
            Get
                Return ResourceManager.GetString("EventLogInformation", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to //Event[System/EventID={0}]/System.
        '''</summary>
        Friend ReadOnly Property EventLogSingleEventXpath() As String
            Get
                Return ResourceManager.GetString("EventLogSingleEventXpath", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to vi_t_.
        '''</summary>
        Friend ReadOnly Property EventLogTypesNames() As String
            Get
                Return ResourceManager.GetString("EventLogTypesNames", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to vi_m_i_t.
        '''</summary>
        Friend ReadOnly Property EventMessageIsTruncated() As String
            Get
                Return ResourceManager.GetString("EventMessageIsTruncated", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to vi.tit.
        '''</summary>
        Friend ReadOnly Property EventViewDefaultTitle() As String
            Get
                Return ResourceManager.GetString("EventViewDefaultTitle", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to en-us.
        '''</summary>
        Friend ReadOnly Property EventViewerDefaultCulture() As String
            Get
                Return ResourceManager.GetString("EventViewerDefaultCulture", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to vi_l1xy.
        '''</summary>
        Friend ReadOnly Property EventXmlFileLogCacheName() As String
            Get
                Return ResourceManager.GetString("EventXmlFileLogCacheName", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to vi_p_a.
        '''</summary>
        Friend ReadOnly Property EventXmlMemoryCacheName() As String
            Get
                Return ResourceManager.GetString("EventXmlMemoryCacheName", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Events.
        '''</summary>
        Friend ReadOnly Property EventXmlRootName() As String
            Get
                Return ResourceManager.GetString("EventXmlRootName", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to {0}: {2}. Details have been saved in the .NET Framework&apos;s own Event Log, post ID {1}..
        '''</summary>
        Friend ReadOnly Property ExceptionMessageCombined() As String
            Get
                Return ResourceManager.GetString("ExceptionMessageCombined", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to vi_d.vi.
        '''</summary>
        Friend ReadOnly Property ExportLogFileName() As String
            Get
                Return ResourceManager.GetString("ExportLogFileName", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to (\bhttps*:\/).*$.
        '''</summary>
        Friend ReadOnly Property HostRegexPattern() As String
            Get
                Return ResourceManager.GetString("HostRegexPattern", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to $t1.
        '''</summary>
        Friend ReadOnly Property HostReplacePattern() As String
            Get
                Return ResourceManager.GetString("HostReplacePattern", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to &lt;meta http-equiv=&quot;X-UA-Compatible&quot; content=&quot;IE=9&quot; /&gt;.
        '''</summary>
        Friend ReadOnly Property IEStyleSupplement() As String
            Get
                Return ResourceManager.GetString("IEStyleSupplement", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to vi_l2xy.
        '''</summary>
        Friend ReadOnly Property InfoPageDocumentCacheName() As String
            Get
                Return ResourceManager.GetString("InfoPageDocumentCacheName", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to vi_l7xy.
        '''</summary>
        Friend ReadOnly Property InfoPageResourcesCacheName() As String
            Get
                Return ResourceManager.GetString("InfoPageResourcesCacheName", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to {0}: {2}. The event entry, post ID {1}, contains details..
        '''</summary>
        Friend ReadOnly Property InnerExceptionMessageCombined() As String
            Get
                Return ResourceManager.GetString("InnerExceptionMessageCombined", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to vi.384.
        '''</summary>
        Friend ReadOnly Property ItemsPerPage() As String
            Get
                Return ResourceManager.GetString("ItemsPerPage", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to 5.
        '''</summary>
        Friend ReadOnly Property LengthOfID() As String
            Get
                Return ResourceManager.GetString("LengthOfID", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to vi_l9xy.
        '''</summary>
        Friend ReadOnly Property LicenseCacheName() As String
            Get
                Return ResourceManager.GetString("LicenseCacheName", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Domain: .
        '''</summary>
        Friend ReadOnly Property LicenseDomain() As String
            Get
                Return ResourceManager.GetString("LicenseDomain", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Your SpotAfault license is valid..
        '''</summary>
        Friend ReadOnly Property LicenseIsValid() As String
            Get
                Return ResourceManager.GetString("LicenseIsValid", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Sorry, SpotAfault does not seem to be licensed..
        '''</summary>
        Friend ReadOnly Property LicenseNoLicense() As String
            Get
                Return ResourceManager.GetString("LicenseNoLicense", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Your license file cannot be validated. An application restart may resolve the issue..
        '''</summary>
        Friend ReadOnly Property LicenseNotValidText() As String
            Get
                Return ResourceManager.GetString("LicenseNotValidText", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to vi.email.txt.
        '''</summary>
        Friend ReadOnly Property LoggerEmailAttachmentDefault() As String
            Get
                Return ResourceManager.GetString("LoggerEmailAttachmentDefault", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to vi_l8xy.
        '''</summary>
        Friend ReadOnly Property LogSettingsCacheName() As String
            Get
                Return ResourceManager.GetString("LogSettingsCacheName", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to vi.max384.
        '''</summary>
        Friend ReadOnly Property MaxItemsPerPage() As String
            Get
                Return ResourceManager.GetString("MaxItemsPerPage", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to vi_p_sli_record.
        '''</summary>
        Friend ReadOnly Property MemoryLogCacheName() As String
            Get
                Return ResourceManager.GetString("MemoryLogCacheName", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Multiple domains.
        '''</summary>
        Friend ReadOnly Property MultiDomains() As String
            Get
                Return ResourceManager.GetString("MultiDomains", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to &lt;!-- SpotAFault Event Log --&gt;.
        '''</summary>
        Friend ReadOnly Property NameToAuthenticate() As String
            Get
                Return ResourceManager.GetString("NameToAuthenticate", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to n/a.
        '''</summary>
        Friend ReadOnly Property NotAvailable() As String
            Get
                Return ResourceManager.GetString("NotAvailable", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to page_processing_time.
        '''</summary>
        Friend ReadOnly Property PageProcessingTime() As String
            Get
                Return ResourceManager.GetString("PageProcessingTime", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ProfileSettingsQuery() As String
            Get
                Return ResourceManager.GetString("ProfileSettingsQuery", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ResourceDocumentCacheName() As String
            Get
                Return ResourceManager.GetString("ResourceDocumentCacheName", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to vi_k_krnf.
        '''</summary>
        Friend ReadOnly Property ResourceKeyNotFound() As String
            Get
                Return ResourceManager.GetString("ResourceKeyNotFound", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to vi.rsole.
        '''</summary>
        Friend ReadOnly Property RssLinkId() As String
            Get
                Return ResourceManager.GetString("RssLinkId", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to vi_l0xy.
        '''</summary>
        Friend ReadOnly Property SettingsDocumentCacheName() As String
            Get
                Return ResourceManager.GetString("SettingsDocumentCacheName", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to   .
        '''</summary>
        Friend ReadOnly Property SpaceCharacter() As String
            Get
                Return ResourceManager.GetString("SpaceCharacter", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to vi_p_a_s_.
        '''</summary>
        Friend ReadOnly Property StoredPorceduresPrefix() As String
            Get
                Return ResourceManager.GetString("StoredPorceduresPrefix", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to vi_l2xyz.
        '''</summary>
        Friend ReadOnly Property TextResourcesCacheName() As String
            Get
                Return ResourceManager.GetString("TextResourcesCacheName", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to en.
        '''</summary>
        Friend ReadOnly Property UserLanguageDefault() As String
            Get
                Return ResourceManager.GetString("UserLanguageDefault", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to vi.query.i.
        '''</summary>
        Friend ReadOnly Property ValidateInfoChecksScriptResource() As String
            Get
                Return ResourceManager.GetString("ValidateInfoChecksScriptResource", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to StatusCode.
        '''</summary>
        Friend ReadOnly Property ValidPageStatus() As String
            Get
                Return ResourceManager.GetString("ValidPageStatus", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to 1.5.
        '''</summary>
        Friend ReadOnly Property VersionString() As String
            Get
                Return ResourceManager.GetString("VersionString", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to vi_copy.
        '''</summary>
        Friend ReadOnly Property ViewerCopyright() As String
            Get
                Return ResourceManager.GetString("ViewerCopyright", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to .cssXml.
        '''</summary>
        Friend ReadOnly Property ViewerInlineCss() As String
            Get
                Return ResourceManager.GetString("ViewerInlineCss", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to vi_l3xyz.
        '''</summary>
        Friend ReadOnly Property ViewerSettingsCacheName() As String
            Get
                Return ResourceManager.GetString("ViewerSettingsCacheName", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to &lt;br /&gt;&lt;a href=&apos;#&apos; class=&apos;linkBt rel_show&apos; rel=&apos;xmlOfEvent&apos;&gt;vi_the event details exceeds the maximum allowed size for viewing directly in the event viewer.&lt;/a&gt;&lt;div id=&apos;xmlOfEvent&apos; class=&apos;drp&apos; style=&apos;display: none;&apos;&gt;&lt;textarea spellcheck=&quot;false&quot;&gt;vi_{0}&lt;/textarea&gt;&lt;/div&gt;.
        '''</summary>
        Friend ReadOnly Property XmlDetailsExceededMaxSize() As String
            Get
                Return ResourceManager.GetString("XmlDetailsExceededMaxSize", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
