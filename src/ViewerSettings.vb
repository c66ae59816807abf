''' <summary>
''' Read-only front over the cached Settings.ViewerSettings object. Each property calls SettingsBag,
''' so every read goes through RSManager.GetViewerSettings with the same resource-defined cache key.
''' </summary>
Class ViewerSettings

    Private Sub New()
    End Sub

#Region " Properties "

    ''' <summary>
    ''' Helper.CurrentLogViewer checks IsEnabled on this list, then searches it by authentication
    ''' kind for roles, IP ranges and tokens, in that order.
    ''' </summary>
    Friend Shared ReadOnly Property ViewersWithAccess() As ViewerAccessList
        Get
            Return SettingsBag.ViewersWithAccess
        End Get
    End Property

    Friend Shared ReadOnly Property DefaultFilter() As EventFilter
        Get
            Return SettingsBag.DefaultFilter
        End Get
    End Property

    Friend Shared ReadOnly Property EventViewerCacheDuration() As Integer
        Get
            Return SettingsBag.EventViewerCacheDuration
        End Get
    End Property

    Friend Shared ReadOnly Property AutoCloseDelay() As Integer
        Get
            Return SettingsBag.AutoCloseDelay
        End Get
    End Property

    ''' <summary>
    ''' Returns the settings object's own list rather than a copy built here.
    ''' </summary>
    Friend Shared ReadOnly Property ExternalCssPaths() As List(Of String)
        Get
            Return SettingsBag.ExternalCssPaths
        End Get
    End Property

    Friend Shared ReadOnly Property ExternalScriptPaths() As List(Of String)
        Get
            Return SettingsBag.ExternalScriptPaths
        End Get
    End Property

    Friend Shared ReadOnly Property DetailedMessages() As Boolean
        Get
            Return SettingsBag.DetailedMessages
        End Get
    End Property

#End Region

#Region " Methods "

    ''' <summary>
    ''' Resolves the settings on every call, so each property reads the current cache entry.
    ''' </summary>
    Private Shared Function SettingsBag() As Settings.ViewerSettings
        Dim cacheKey As String = My.Resources.ViewerSettingsCacheName
        Return RSManager.GetViewerSettings(cacheKey)
    End Function

#End Region

End Class
