Imports System.Globalization

''' <summary>
''' Read-only front over the cached Settings.LogSettings object. Each property calls SettingsBag, so
''' every read goes through RSManager.GetLogSettings with the same cache key.
''' </summary>
Class LogSettings

    Private Sub New()
    End Sub

#Region " Properties "

    Friend Shared ReadOnly Property ApplicationName() As String
        Get
            Return SettingsBag.ApplicationName
        End Get
    End Property

    Friend Shared ReadOnly Property ConnectionStringName() As String
        Get
            Return SettingsBag.ConnectionStringName
        End Get
    End Property

    ''' <summary>
    ''' Both 4XX modules format event codes with this culture to build text resource keys.
    ''' </summary>
    Friend Shared ReadOnly Property DefaultCulture() As CultureInfo
        Get
            Return SettingsBag.DefaultCulture
        End Get
    End Property

    Friend Shared ReadOnly Property DisableWhenDebug() As Boolean
        Get
            Return SettingsBag.DisableWhenDebug
        End Get
    End Property

    ''' <summary>
    ''' Returns the settings object's own list of targets; no copy is made here.
    ''' </summary>
    Friend Shared ReadOnly Property EventLogTargets() As List(Of LogTarget)
        Get
            Return SettingsBag.EventLogTargets
        End Get
    End Property

    Friend Shared ReadOnly Property Filters() As LogFilters
        Get
            Return SettingsBag.Filters
        End Get
    End Property

    Friend Shared ReadOnly Property LogProfiles() As List(Of EventTypeLogProfile)
        Get
            Return SettingsBag.LogProfiles
        End Get
    End Property

    Friend Shared ReadOnly Property CacheExpiry() As Integer
        Get
            Return SettingsBag.CacheExpiry
        End Get
    End Property

    Friend Shared ReadOnly Property MaxEventMessageSize() As Integer
        Get
            Return SettingsBag.MaxEventMessageSize
        End Get
    End Property

    Friend Shared ReadOnly Property MaxEventXmlSize() As Integer
        Get
            Return SettingsBag.MaxEventXmlSize
        End Get
    End Property

    ''' <summary>
    ''' A TimeSpan, not a number. Helper reads its TotalMinutes in both date conversions, and only
    ''' while OffsetTimeIsEnabled is True.
    ''' </summary>
    Friend Shared ReadOnly Property OffsetMinutes() As TimeSpan
        Get
            Return SettingsBag.OffsetMinutes
        End Get
    End Property

    ''' <summary>
    ''' When False, Helper falls back to the server's local time zone for conversions.
    ''' </summary>
    Friend Shared ReadOnly Property OffsetTimeIsEnabled() As Boolean
        Get
            Return SettingsBag.OffsetTimeIsEnabled
        End Get
    End Property

    Friend Shared ReadOnly Property SendAttachment() As Boolean
        Get
            Return SettingsBag.SendAttachment
        End Get
    End Property

    Friend Shared ReadOnly Property SendAsync() As Boolean
        Get
            Return SettingsBag.SendAsync
        End Get
    End Property


#End Region

#Region " Methods "

    ''' <summary>
    ''' Resolves the settings on each call, using a cache key from the project resources, so every
    ''' property shares one cache entry.
    ''' </summary>
    Private Shared Function SettingsBag() As Settings.LogSettings
        Dim cacheKey As String = My.Resources.LogSettingsCacheName
        Return RSManager.GetLogSettings(cacheKey)
    End Function

#End Region

End Class
