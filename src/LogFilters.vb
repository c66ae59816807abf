' A list of filters together with a stored default action. IsMatch reports whether any filter
' matches the inner XML of a document's root element.
Imports System
Imports System.Collections.Generic
Imports System.Text.RegularExpressions
Imports System.Xml

Friend Class LogFilters
  Inherits List(Of LogFilter)

  Private _DefaultAction As LogFiltersDefaultActions

  Friend Sub New(ByVal defaultAction As LogFiltersDefaultActions, ByVal filters As List(Of LogFilter))
    _DefaultAction = defaultAction
    For Each item As LogFilter In filters
      Me.Add(item)
    Next
  End Sub

  Friend ReadOnly Property DefaultAction() As LogFiltersDefaultActions
    Get
      Return _DefaultAction
    End Get
  End Property

  ''' <summary>
  ''' Returns True on the first match, checking the filters in list order. Regex filters use their
  ''' parsed options; text filters use an ordinal, case-sensitive substring search. An empty list
  ''' returns False, and DefaultAction is not consulted here.
  ''' </summary>
  Friend Function IsMatch(ByVal xmlDoc As XmlDocument) As Boolean
    For Each filter As LogFilter In Me
      Dim xml As XmlElement = xmlDoc.DocumentElement
      Select Case filter.FilterType
        Case LogFilterTypes.Regex
          If Regex.IsMatch(xml.InnerXml, filter.FilterText, filter.RegexOptions) Then
            Return True
          End If
        Case LogFilterTypes.Text
          If xml.InnerXml.IndexOf(filter.FilterText, StringComparison.Ordinal) <> -1 Then
            Return True
          End If
      End Select
    Next
    Return False
  End Function
End Class
