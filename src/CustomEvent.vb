Imports System.Collections.Specialized
Imports System.Web.Management

''' <summary>
''' A web event raised by the host application or by this library. The code given is counted from
''' WebEventCodes.WebExtendedBase, as the framework requires of custom events, so 404 is raised as
''' 100404.
''' </summary>
Public Class CustomEvent
    Inherits WebBaseEvent

    Private _EventType As EventLogTypes
    Private _ExtendedData As NameValueCollection

    Public Sub New(ByVal message As String, ByVal eventSource As Object, ByVal type As EventLogTypes, ByVal eventCode As Integer, ByVal eventDetailCode As Integer)
        MyBase.New(message, eventSource, WebEventCodes.WebExtendedBase + eventCode, eventDetailCode)
        _EventType = type
    End Sub

    Public Sub New(ByVal message As String, ByVal eventSource As Object, ByVal type As EventLogTypes, ByVal eventCode As Integer, ByVal data As NameValueCollection)
        MyBase.New(message, eventSource, WebEventCodes.WebExtendedBase + eventCode)
        _EventType = type
        _ExtendedData = data
    End Sub

    Public ReadOnly Property EventType() As EventLogTypes
        Get
            Return _EventType
        End Get
    End Property

    ''' <summary>
    ''' The exception the event reports, set by the code that raises it; Nothing when there is none.
    ''' </summary>
    Public Property Exception As Exception

    Public ReadOnly Property ExtendedData() As NameValueCollection
        Get
            Return _ExtendedData
        End Get
    End Property

End Class
