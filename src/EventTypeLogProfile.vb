''' <summary>
''' Immutable pairing of an event type with the detail level chosen for it; both values are set once
''' by the constructor and only read afterwards.
''' </summary>
Friend Class EventTypeLogProfile
  Private _DetailLevel As EventLogDetail
  Private _EventType As EventLogTypes
  Friend Sub New(ByVal entryType As EventLogTypes, ByVal logDetail As EventLogDetail)
    _EventType = entryType
    _DetailLevel = logDetail
  End Sub
  Friend ReadOnly Property DetailLevel() As EventLogDetail
    Get
      Return _DetailLevel
    End Get
  End Property
  Friend ReadOnly Property EventType() As EventLogTypes
    Get
      Return _EventType
    End Get
  End Property
End Class
