''' <summary>
''' Holds the access entries as a list together with an IsEnabled switch. Each ViewerAccess pairs an
''' authentication kind, a trust level and a token whose meaning depends on that kind: a role name,
''' an address range or a request token in Helper.CurrentLogViewer.
''' </summary>
Friend Class ViewerAccessList
    Inherits List(Of ViewerAccess)

    ''' <summary>
    ''' When False, Helper.CurrentLogViewer grants local High trust without reading any entry.
    ''' </summary>
    Public Property IsEnabled As Boolean

    Friend Sub New()
    End Sub

End Class

''' <summary>
''' Immutable entry; CurrentLogViewer also creates these directly for the local and fallback
''' results.
''' </summary>
Friend Class ViewerAccess

    Private _UserType As AuthenticationType
    Private _TrustLevel As TrustLevels
    Private _Token As String

    Friend Sub New(ByVal type As AuthenticationType, ByVal level As TrustLevels, ByVal userToken As String)
        _UserType = type
        _TrustLevel = level
        _Token = userToken
    End Sub

#Region " Properties "

    Friend ReadOnly Property UserType() As AuthenticationType
        Get
            Return _UserType
        End Get
    End Property

    Friend ReadOnly Property TrustLevel() As TrustLevels
        Get
            Return _TrustLevel
        End Get
    End Property

    ''' <summary>
    ''' Interpreted by kind: a role name, "start-end" address text, or a value compared with the
    ''' request's token.
    ''' </summary>
    Friend ReadOnly Property Token() As String
        Get
            Return _Token
        End Get
    End Property

#End Region

End Class
