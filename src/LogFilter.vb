' Holds one log filter: its type, its pattern or search text and, for regex filters only, regex
' options parsed from a string of option letters. The options start as None.
Imports System
Imports System.Text.RegularExpressions

Friend NotInheritable Class LogFilter
  Private _RegexOptions As RegexOptions = RegexOptions.None 'set to defaults anyway
  Private _FilterText As String
  Private _FilterType As LogFilterTypes

  Friend Sub New(ByVal type As LogFilterTypes, ByVal text As String, ByVal options As String)
    _FilterType = type
    _FilterText = text

    ' Options apply only to regex filters; for text filters the options string is not read and
    ' RegexOptions stays None.
    If type = LogFilterTypes.Regex Then
      GetOptions(options)
    End If
  End Sub

  Friend ReadOnly Property FilterText() As String
    Get
      Return _FilterText
    End Get
  End Property

  Friend ReadOnly Property FilterType() As LogFilterTypes
    Get
      Return _FilterType
    End Get
  End Property

  Friend ReadOnly Property RegexOptions() As RegexOptions
    Get
      Return _RegexOptions
    End Get
  End Property

  ''' <summary>
  ''' Each recognised letter ORs in one flag, so order and repeats do not matter, and other letters
  ''' are ignored. For example, "ix" gives IgnoreCase Or IgnorePatternWhitespace.
  ''' </summary>
  Private Sub GetOptions(ByVal options As String)
    Dim letter As Char
    For Each letter In options.ToCharArray()
      Select Case letter
        Case "i"c 'ignore case
          _RegexOptions = _RegexOptions Or RegexOptions.IgnoreCase
        Case "m"c 'multi line
          _RegexOptions = _RegexOptions Or RegexOptions.Multiline
        Case "s"c 'single line
          _RegexOptions = _RegexOptions Or RegexOptions.Singleline
        Case "x"c 'ignore whitespace (code comments)
          _RegexOptions = _RegexOptions Or RegexOptions.IgnorePatternWhitespace
      End Select
    Next
  End Sub

End Class
