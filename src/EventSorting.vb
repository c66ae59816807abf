''' <summary>
''' Compares two BasicEventInformation items on the one field chosen at construction, as an
''' IComparer for non-generic sorts; the direction is a sign applied to every result.
''' </summary>
Friend Class EventSorting : Implements IComparer
  ''' <summary>
  ''' Sign applied to every result. The default of -1 gives descending order, and the constructor
  ''' sets 1 for ascending.
  ''' </summary>
  Private _Ascending As Integer = -1
  Private _SortBy As EventSortOption = EventSortOption.SortByDate
  Public Sub New(ByVal sortBy As EventSortOption, ByVal ascending As Boolean)
    _SortBy = sortBy
    If ascending Then
      _Ascending = 1
    End If
  End Sub
  ''' <summary>
  ''' An item that is not a BasicEventInformation throws on the cast. A _SortBy value with no
  ''' matching case leaves 0, so all items compare equal.
  ''' </summary>
  Public Overridable Function Compare(ByVal firstItem As Object, ByVal secondItem As Object) As Integer Implements System.Collections.IComparer.Compare
    Dim objFirst As BasicEventInformation = CType(firstItem, BasicEventInformation)
    Dim objSecond As BasicEventInformation = CType(secondItem, BasicEventInformation)
    Dim iResults As Integer = 0
    Select Case _SortBy
      Case EventSortOption.SortByAppName
        iResults = String.Compare(objFirst.ApplicationName, objSecond.ApplicationName, StringComparison.OrdinalIgnoreCase)
      Case EventSortOption.SortByEventCode
        If objFirst.EventCode > objSecond.EventCode Then
          iResults = 1
        ElseIf objFirst.EventCode = objSecond.EventCode Then
          iResults = 0
        Else
          iResults = -1
        End If
      Case EventSortOption.SortByEventDetailCode
        If objFirst.EventDetailCode > objSecond.EventDetailCode Then
          iResults = 1
        ElseIf objFirst.EventDetailCode = objSecond.EventDetailCode Then
          iResults = 0
        Else
          iResults = -1
        End If
      Case EventSortOption.SortByEventType
        '-- Compare only the friendly string
        '-- representation of the type so Success &
        '-- Failure events are grouped with their general types.
        Dim strFirstEventtype As String = objFirst.EventType.ToString.Replace("Success", "").Replace("Failure", "")
        ' The types SuccessAudit and FailureAudit both become "Audit", so they compare equal and
        ' sort together.
        Dim strSecondEventtype As String = objSecond.EventType.ToString.Replace("Success", "").Replace("Failure", "")
        iResults = String.Compare(strFirstEventtype, strSecondEventtype, StringComparison.OrdinalIgnoreCase)
      Case EventSortOption.SortByEventMessage
        iResults = String.Compare(objFirst.EventMessage, objSecond.EventMessage, StringComparison.OrdinalIgnoreCase)
      Case EventSortOption.SortByDate
        iResults = DateTime.Compare(objFirst.EventTime, objSecond.EventTime)
    End Select
    ' If the first event is later, the date case gives 1. A descending sort turns this into -1, so
    ' newer events come first.
    Return iResults * _Ascending
  End Function
End Class
