' Holds logging configuration fixed at construction. Every value comes through the constructor and
' is exposed by a getter-only property, so an instance's fields never change after it is built.
' List properties return the stored List instances themselves, so their contents can still change
' through any reader.
Imports System.Globalization
Namespace Settings

    Friend Class LogSettings

        ''' <summary>
        ''' Nothing is validated, so null lists, null culture or negative sizes are stored exactly
        ''' as given.
        ''' </summary>
        Friend Sub New(ByVal appName As String, _
                       ByVal culture As Globalization.CultureInfo, _
                       ByVal disableDebug As Boolean, _
                       ByVal profiles As List(Of EventTypeLogProfile), _
                       ByVal maxEventMsg As Integer, _
                       ByVal maxEventXml As Integer, _
                       ByVal targets As List(Of LogTarget), _
                       ByVal connectionStringName As String, _
                       ByVal attachment As Boolean, _
                       ByVal filterList As LogFilters, _
                       ByVal offsetMinutes As TimeSpan, _
                       ByVal offsetEnabled As Boolean, _
                       ByVal sendAsync As Boolean, _
                       ByVal cacheExpiry As Integer)

            ' Each of the 14 positional arguments maps to one backing field. Swapping two
            ' arguments of the same type, such as the two size Integers or the Booleans, still
            ' compiles and silently stores the wrong setting.
            _ApplicationName = appName
            _DefaultCulture = culture
            _DisableWhenDebug = disableDebug
            _MaxEventMessageSize = maxEventMsg
            _MaxEventXmlSize = maxEventXml
            _EventLogTargets = targets
            _ConnectionStringName = connectionStringName
            _SendAttachment = attachment
            _Filters = filterList
            _LogProfiles = profiles
            _OffsetMinutes = offsetMinutes
            _OffsetTimeIsEnabled = offsetEnabled
            _SendAsync = sendAsync
            _CacheExpiry = cacheExpiry

        End Sub


        Private _ApplicationName As String
        Friend ReadOnly Property ApplicationName() As String
            Get
                Return _ApplicationName
            End Get
        End Property

        ''' <summary>
        ''' Holds a name, not a connection string; nothing in this class resolves it.
        ''' </summary>
        Private _ConnectionStringName As String
        Friend ReadOnly Property ConnectionStringName() As String
            Get
                Return _ConnectionStringName
            End Get
        End Property

        Private _DefaultCulture As CultureInfo
        Friend ReadOnly Property DefaultCulture() As CultureInfo
            Get
                Return _DefaultCulture
            End Get
        End Property

        Private _DisableWhenDebug As Boolean
        Friend ReadOnly Property DisableWhenDebug() As Boolean
            Get
                Return _DisableWhenDebug
            End Get
        End Property

        Private _EventLogTargets As List(Of LogTarget)
        ''' <summary>
        ''' Returns the stored list itself, so items a caller adds or removes are seen by every
        ''' other reader of this instance.
        ''' </summary>
        Friend ReadOnly Property EventLogTargets() As List(Of LogTarget)
            Get
                Return _EventLogTargets
            End Get
        End Property

        Private _Filters As LogFilters
        Friend ReadOnly Property Filters() As LogFilters
            Get
                Return _Filters
            End Get
        End Property

        Private _LogProfiles As List(Of EventTypeLogProfile)
        ''' <summary>
        ''' Shares the caller's list in the same way as EventLogTargets.
        ''' </summary>
        Friend ReadOnly Property LogProfiles() As List(Of EventTypeLogProfile)
            Get
                Return _LogProfiles
            End Get
        End Property

        ''' <summary>
        ''' A plain Integer; this class applies no unit or range to it.
        ''' </summary>
        Private _CacheExpiry As Integer
        Friend ReadOnly Property CacheExpiry() As Integer
            Get
                Return _CacheExpiry
            End Get
        End Property

        Private _MaxEventMessageSize As Integer
        Friend ReadOnly Property MaxEventMessageSize() As Integer
            Get
                Return _MaxEventMessageSize
            End Get
        End Property

        Private _MaxEventXmlSize As Integer
        Friend ReadOnly Property MaxEventXmlSize() As Integer
            Get
                Return _MaxEventXmlSize
            End Get
        End Property


        ''' <summary>
        ''' Despite the name, this holds a TimeSpan exactly as passed. Nothing here converts it to
        ''' or from minutes, and it is stored whatever OffsetTimeIsEnabled says.
        ''' </summary>
        Private _OffsetMinutes As TimeSpan
        Friend ReadOnly Property OffsetMinutes() As TimeSpan
            Get
                Return _OffsetMinutes
            End Get
        End Property

        Private _OffsetTimeIsEnabled As Boolean
        Friend ReadOnly Property OffsetTimeIsEnabled() As Boolean
            Get
                Return _OffsetTimeIsEnabled
            End Get
        End Property

        Private _SendAttachment As Boolean
        Friend ReadOnly Property SendAttachment() As Boolean
            Get
                Return _SendAttachment
            End Get
        End Property

        Private _SendAsync As Boolean
        Friend ReadOnly Property SendAsync() As Boolean
            Get
                Return _SendAsync
            End Get
        End Property

    End Class

End Namespace
