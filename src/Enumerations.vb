' Declares named constants for trust levels, page kinds, message kinds, authentication methods,
' email formats, path kinds, log filters, sort options, event types, detail levels, log targets
' and viewer pages. The first region holds enumerations without the Flags attribute, and the
' second marks each of its enumerations with Flags.
#Region "(Public) Enumeration declarations"
''' <summary>
''' Values rise with trust, so levels can be compared numerically, for example High (3) is greater
''' than Low (1).
''' </summary>
Friend Enum TrustLevels
    High = 3
    Medium = 2
    Low = 1
    None = 0
End Enum

Friend Enum InfoPageTypes
    None = 0
    InfoOnly = 1
    TestLogTargets = 2
End Enum

Friend Enum MessageTypes
    NoMessage = 0
    ErrorMessage = 1
    InformationMessage = 2
End Enum

Friend Enum AuthenticationType
    None = 0
    IpRange = 1
    RoleName = 2
    Token = 3
    IsLocal = 4
End Enum

Friend Enum EmailFormats
    None = 0
    Html = 1
    Plaintext = 2
End Enum

Friend Enum PathInfoTypes
    None = 0
    LogFile = 1
    Resources = 2
    License = 3
    Settings = 4
    BackUpFile = 5
    Logdirectory = 6
    RootDirectory = 7
    InfoPageDocument = 8
    SqLiteDbFile = 9
End Enum

Friend Enum LogFilterTypes
    Text = 1
    Regex = 2
End Enum

Friend Enum LogFiltersDefaultActions
    LogEvents = 1
    NoAction = 2
End Enum

Friend Enum EventSortOption
    None = 0
    SortByAppName = 1
    SortByDate = 2
    SortByEventCode = 3
    SortByEventDetailCode = 4
    SortByEventType = 5
    SortByEventMessage = 6
End Enum


#End Region
#Region "(Default) Enumerations"

''' <summary>
''' Each value is a distinct power of two, so types combine with Or, for example Error Or Warning
''' gives 3.
''' </summary>
<System.Flags()> _
Public Enum EventLogTypes
    [Error] = 1
    Warning = 2
    Information = 4
    SuccessAudit = 8
    FailureAudit = 16
    Heartbeat = 32
End Enum

<Flags()> _
Friend Enum EventFilterOptions
    None = 0
    AllOptions = 1
    Application = 2
    EventId = 3
    EventCode = 4
    EventMessage = 5
    EventType = 6
End Enum

<Flags()> _
Friend Enum TextFilterOptions
    None = 0
    AllAvailable = 1
    ApplicationName = 2
    EventCode = 3
    EventDetailCode = 4
    EventMessage = 5
End Enum

<Flags()> _
Friend Enum EventLogDetail
    NoDetails = 0
    BaseEventDetails = 1
    ApplicationDetails = 2
    ProcessDetails = 4
    ProcessStatistics = 8
    RequestDetails = 16
    ExceptionDetails = 32
    FormDetails = 64
    HeadersDetails = 128
    ServerVariables = 256
End Enum

<Flags()> _
Friend Enum LogTargets
    NoStores = 0
    NoAction = 1
    ToEmail = 2
    ToMSSQL = 4
    ToFile = 8
    ToMemory = 16
End Enum

<Flags()> _
Friend Enum ViewerPageTypes
    None = 0
    SingleEventDetails = 1
    EventListView = 2
    SingleEventExport = 4
    ExportEventView = 8
    NoLicenseView = 16
    AjaxView = 32
End Enum

#End Region
