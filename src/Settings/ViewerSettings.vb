' Carries the event viewer's settings as values fixed at construction and exposed through
' getter-only properties. Nothing is copied, so the two path lists are the caller's own List
' instances, and changes to them show through ExternalCssPaths and ExternalScriptPaths.
Namespace Settings

    Friend Class ViewerSettings


        ''' <summary>
        ''' Takes seven positional arguments, two of them Integers; swapping viewerCacheDuration and
        ''' autoCloseDelay compiles without error.
        ''' </summary>
        Friend Sub New(ByVal viewerCacheDuration As Integer, ByVal cssPaths As List(Of String), ByVal scriptPaths As List(Of String), ByVal filter As EventFilter, ByVal accessList As ViewerAccessList, ByVal detailedMessages As Boolean, ByVal autoCloseDelay As Integer)

            _EventViewerCacheDuration = viewerCacheDuration
            _ExternalCssPaths = cssPaths
            _ExternalScriptPaths = scriptPaths
            _DefaultFilter = filter
            _ViewersWithAccess = accessList
            _DetailedMessages = detailedMessages
            ' autoCloseDelay is stored as a plain integer with no unit applied here.
            _AutoCloseDelay = autoCloseDelay

        End Sub

        ''' <summary>
        ''' DefaultFilter and ViewersWithAccess keep whatever reference was passed, possibly
        ''' Nothing, and all readers share that one instance.
        ''' </summary>
        Private _DefaultFilter As EventFilter
        Friend ReadOnly Property DefaultFilter() As EventFilter
            Get
                Return _DefaultFilter
            End Get
        End Property

        ''' <summary>
        ''' Stored as a bare Integer; this class gives it no unit or range.
        ''' </summary>
        Private _EventViewerCacheDuration As Integer
        Friend ReadOnly Property EventViewerCacheDuration() As Integer
            Get
                Return _EventViewerCacheDuration
            End Get
        End Property

        Private _AutoCloseDelay As Integer
        Friend ReadOnly Property AutoCloseDelay() As Integer
            Get
                Return _AutoCloseDelay
            End Get
        End Property

        Private _ExternalCssPaths As List(Of String)
        Friend ReadOnly Property ExternalCssPaths() As List(Of String)
            Get
                Return _ExternalCssPaths
            End Get
        End Property

        Private _ExternalScriptPaths As List(Of String)
        Friend ReadOnly Property ExternalScriptPaths() As List(Of String)
            Get
                Return _ExternalScriptPaths
            End Get
        End Property

        Private _ViewersWithAccess As ViewerAccessList
        Friend ReadOnly Property ViewersWithAccess() As ViewerAccessList
            Get
                Return _ViewersWithAccess
            End Get
        End Property

        Private _DetailedMessages As Boolean
        Friend ReadOnly Property DetailedMessages() As Boolean
            Get
                Return _DetailedMessages
            End Get
        End Property

    End Class

End Namespace
