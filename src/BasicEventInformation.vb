''' <summary>
''' The sortable summary of one logged event. EventTime is held in UTC.
''' </summary>
Friend Class BasicEventInformation
    Friend Property ApplicationName As String
    Friend Property EventCode As Integer
    Friend Property EventDetailCode As Integer
    Friend Property EventID As Guid
    Friend Property EventMessage As String
    Friend Property EventTime As DateTime
    Friend Property EventType As EventLogTypes
End Class
