''' <summary>
''' Holds a message type and text together with a count of affected items. The constructor fixes all
''' three values, and read-only properties expose them.
''' </summary>
Friend Class InformationMessage

    Private _MessageString As String
    Private _TypeOfMessage As MessageTypes
    ''' <summary>
    ''' The constructor stores the count as given, without any range check.
    ''' </summary>
    Private _AffectedItems As Integer

    Friend Sub New(ByVal type As MessageTypes, ByVal message As String, ByVal items As Integer)
        _TypeOfMessage = type
        _MessageString = message
        _AffectedItems = items
    End Sub

#Region " Properties "

    Friend ReadOnly Property AffectedItems() As Integer
        Get
            Return _AffectedItems
        End Get
    End Property

    Friend ReadOnly Property MessageString() As String
        Get
            Return _MessageString
        End Get
    End Property

    Friend ReadOnly Property TypeOfMessage() As MessageTypes
        Get
            Return _TypeOfMessage
        End Get
    End Property

#End Region

End Class
