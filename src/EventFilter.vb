' Holds filter, sort and paging settings for a list of events, and packs them into one string and
' back. ToString joins nineteen fields with commas in a fixed order, encodes the text as UTF-8 and
' then Base64, and the string constructor reverses those steps through SetValues. A bad Base64
' string, a wrong field count or any parse failure makes SetValues fall back to SetDefaultValues,
' which copies ViewerSettings.DefaultFilter. The parameterless constructor keeps the field
' initializers and computes a 31-day date window.
Imports System.Text
Imports System.Web
Imports System.Xml

''' <summary>
''' The attribute lets runtime serializers store the whole object; the comma-separated string from
''' ToString is a separate form.
''' </summary>
<Serializable()> _
Class EventFilter
    ''' <summary>
    ''' The five event-kind flags (Audits, Errors, Heartbeats, Information, Warnings) start as True.
    ''' </summary>
    Private _Audits As Boolean = True
    Private _EarliestDate As DateTime
    Private _Errors As Boolean = True
    Private _Heartbeats As Boolean = True
    Private _Information As Boolean = True
    Private _IsRegex As Boolean
    Private _ItemsPerPage As Integer = 25
    ''' <summary>
    ''' Stamped in UTC when the object is created, can only be set from outside, and is carried
    ''' through the string form.
    ''' </summary>
    Private _LastUpdated As DateTime = DateTime.UtcNow
    Private _LatestDate As DateTime
    Private _PageIndex As Integer = 0
    Private _RenderFilters As Boolean
    Private _SearchString As String = String.Empty
    Private _SortAscending As Boolean
    Private _SortBy As EventSortOption = EventSortOption.SortByDate
    Private _Store As LogTargets = LogTargets.NoAction
    Private _StoreName As String = String.Empty
    Private _TextOption As TextFilterOptions = TextFilterOptions.None
    Private _Warnings As Boolean = True
    Private _TextIsMatch As Boolean

    Friend Sub New()
        ' Takes the date part of the Helper display value of now, adds one day and converts back
        ' with Helper.DisplayToUtcDate, so the window ends at the start of the next display day;
        ' EarliestDate is then 31 days before that.
        Me._LatestDate = Helper.DisplayToUtcDate(Helper.UtcToDisplayDate(DateTime.UtcNow).Date.AddDays(1))
        Me._EarliestDate = Me._LatestDate.AddDays(-31)
    End Sub

    ''' <summary>
    ''' Fills the fields from a string made by ToString; on any decode or parse failure the values
    ''' come from SetDefaultValues instead.
    ''' </summary>
    Friend Sub New(ByVal cookieString As String)
        SetValues(cookieString)
    End Sub

    Friend Property Audits() As Boolean
        Get
            Return Me._Audits
        End Get
        Set(ByVal value As Boolean)
            Me._Audits = value
        End Set
    End Property

    Friend Property EarliestDate() As DateTime
        Get
            Return Me._EarliestDate
        End Get
        Set(ByVal value As DateTime)
            Me._EarliestDate = value
        End Set
    End Property
    Friend Property Errors() As Boolean
        Get
            Return Me._Errors
        End Get
        Set(ByVal value As Boolean)
            Me._Errors = value
        End Set
    End Property
    Friend Property Heartbeats() As Boolean
        Get
            Return Me._Heartbeats
        End Get
        Set(ByVal value As Boolean)
            Me._Heartbeats = value
        End Set
    End Property
    Friend Property Information() As Boolean
        Get
            Return Me._Information
        End Get
        Set(ByVal value As Boolean)
            Me._Information = value
        End Set
    End Property

    Friend Property IsRegex() As Boolean
        Get
            Return Me._IsRegex
        End Get
        Set(ByVal value As Boolean)
            Me._IsRegex = value
        End Set
    End Property

    Friend Property ItemsPerPage() As Integer
        Get
            Return Me._ItemsPerPage
        End Get
        Set(ByVal value As Integer)
            Me._ItemsPerPage = value
        End Set
    End Property

    ''' <summary>
    ''' Write-only, so other code can stamp it but can only read it back through the string form.
    ''' </summary>
    Friend WriteOnly Property LastUpdated() As DateTime
        Set(ByVal value As DateTime)
            Me._LastUpdated = value
        End Set
    End Property

    Friend Property LatestDate() As DateTime
        Get
            Return Me._LatestDate
        End Get
        Set(ByVal value As DateTime)
            Me._LatestDate = value
        End Set
    End Property

    Friend Property PageIndex() As Integer
        Get
            Return Me._PageIndex
        End Get
        Set(ByVal value As Integer)
            Me._PageIndex = value
        End Set
    End Property

    Friend Property RenderFilters() As Boolean
        Get
            Return Me._RenderFilters
        End Get
        Set(ByVal value As Boolean)
            Me._RenderFilters = value
        End Set
    End Property

    Friend Property SearchString() As String
        Get
            Return Me._SearchString
        End Get
        Set(ByVal value As String)
            Me._SearchString = value
        End Set
    End Property

    Friend Property SortAscending() As Boolean
        Get
            Return Me._SortAscending
        End Get
        Set(ByVal value As Boolean)
            Me._SortAscending = value
        End Set
    End Property

    Friend Property SortBy() As EventSortOption
        Get
            Return Me._SortBy
        End Get
        Set(ByVal value As EventSortOption)
            Me._SortBy = value
        End Set
    End Property

    Friend Property Store() As LogTargets
        Get
            Return Me._Store
        End Get
        Set(ByVal value As LogTargets)
            Me._Store = value
        End Set
    End Property

    Friend Property StoreName() As String
        Get
            Return Me._StoreName
        End Get
        Set(ByVal value As String)
            Me._StoreName = value
        End Set
    End Property

    Friend Property TextOption() As TextFilterOptions
        Get
            Return Me._TextOption
        End Get
        Set(ByVal value As TextFilterOptions)
            Me._TextOption = value
        End Set
    End Property

    Friend Property Warnings() As Boolean
        Get
            Return Me._Warnings
        End Get
        Set(ByVal value As Boolean)
            Me._Warnings = value
        End Set
    End Property

    Friend Property TextIsMatch() As Boolean
        Get
            Return Me._TextIsMatch
        End Get
        Set(ByVal value As Boolean)
            Me._TextIsMatch = value
        End Set
    End Property

    ''' <summary>
    ''' The append order must match the indexes read in SetValues. Booleans appear as True or False,
    ''' enums as their integer values, and dates as XmlConvert UTC strings.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim builder As New System.Text.StringBuilder
        Dim encode As String
        Dim theBytes() As Byte
        builder.Append(Me._Audits & ",")
        ' XmlConvert in Utc mode gives text that SetValues reads back with the same mode, so the
        ' round trip keeps the UTC instant.
        builder.Append(XmlConvert.ToString(Me._LatestDate, XmlDateTimeSerializationMode.Utc) & ",")
        builder.Append(Me._Errors & ",")
        builder.Append(Me._Information & ",")
        builder.Append(Me._ItemsPerPage & ",")
        builder.Append(XmlConvert.ToString(Me._LastUpdated, XmlDateTimeSerializationMode.Utc) & ",")
        builder.Append(Me._PageIndex & ",")
        builder.Append(Me._RenderFilters & ",")
        ' The two texts are escaped, so a comma in them does not split the field.
        builder.Append(Uri.EscapeDataString(Me._SearchString) & ",")
        builder.Append(Me._SortAscending & ",")
        ' Enums are written as integers; Enum.Parse in SetValues accepts that numeric text.
        builder.Append(CInt(Me._SortBy) & ",")
        builder.Append(XmlConvert.ToString(Me._EarliestDate, XmlDateTimeSerializationMode.Utc) & ",")
        builder.Append(CInt(Me._Store) & ",")
        builder.Append(Uri.EscapeDataString(Me._StoreName) & ",")
        builder.Append(CInt(Me._TextOption) & ",")
        builder.Append(Me._Warnings & ",")
        builder.Append(Me._IsRegex & ",")
        builder.Append(Me._Heartbeats & ",")
        ' The last field has no trailing comma, so splitting the decoded text yields exactly
        ' nineteen parts.
        builder.Append(Me._TextIsMatch)

        encode = builder.ToString()
        ' Base64 over UTF-8 keeps the result to ASCII letters, digits and a few symbols, with no
        ' commas.
        theBytes = System.Text.Encoding.UTF8.GetBytes(encode)
        Return System.Convert.ToBase64String(theBytes)
    End Function


    ''' <summary>
    ''' Used whenever SetValues rejects its input. PageIndex is reset to 0 and LastUpdated to the
    ''' current UTC time instead of being copied from the default filter.
    ''' </summary>
    Private Sub SetDefaultValues()
        Me._Audits = ViewerSettings.DefaultFilter.Audits
        Me._LatestDate = ViewerSettings.DefaultFilter.LatestDate
        Me._Errors = ViewerSettings.DefaultFilter.Errors
        Me._Information = ViewerSettings.DefaultFilter.Information
        Me._ItemsPerPage = ViewerSettings.DefaultFilter.ItemsPerPage
        Me._LastUpdated = System.DateTime.UtcNow
        Me._PageIndex = 0
        Me._RenderFilters = ViewerSettings.DefaultFilter.RenderFilters
        Me._SearchString = ViewerSettings.DefaultFilter.SearchString
        Me._SortAscending = ViewerSettings.DefaultFilter.SortAscending
        Me._SortBy = ViewerSettings.DefaultFilter.SortBy
        Me._EarliestDate = ViewerSettings.DefaultFilter.EarliestDate
        Me._Store = ViewerSettings.DefaultFilter.Store
        Me._StoreName = ViewerSettings.DefaultFilter.StoreName
        Me._TextOption = ViewerSettings.DefaultFilter.TextOption
        Me._Warnings = ViewerSettings.DefaultFilter.Warnings
        Me._Heartbeats = ViewerSettings.DefaultFilter.Heartbeats
        Me.TextIsMatch = ViewerSettings.DefaultFilter.TextIsMatch
    End Sub
    Private Sub SetValues(ByVal cookieVal As String)

        ' Must equal the number of fields ToString appends; adding a field means changing
        ' ToString, the indexes below, this count and SetDefaultValues together.
        Const cPropertyCount As Integer = 19
        Dim values() As String
        Dim theVal As String
        Dim theBytes() As Byte

        Try
            ' Text that is not valid Base64 throws FormatException here and the whole filter falls
            ' back to defaults.
            theBytes = System.Convert.FromBase64String(cookieVal)
        Catch ex As System.FormatException
            SetDefaultValues()
            Return
        End Try
        theVal = System.Text.Encoding.UTF8.GetString(theBytes)
        ' A value that splits into any count other than nineteen is rejected as a whole; for
        ' example, eighteen parts leads to defaults rather than to shifted fields.
        values = theVal.Split(","c)
        If values.Length <> cPropertyCount Then
            SetDefaultValues()
            Return
        End If

        Try
            Me._Audits = Boolean.Parse(values(0))
            Me._LatestDate = System.Xml.XmlConvert.ToDateTime(values(1), XmlDateTimeSerializationMode.Utc)
            Me._Errors = Boolean.Parse(values(2))
            Me._Information = Boolean.Parse(values(3))
            ' Integer.Parse uses LogSettings.DefaultCulture, and a number too large for Integer
            ' raises OverflowException, which is caught below.
            Me._ItemsPerPage = Integer.Parse(values(4), LogSettings.DefaultCulture)
            Me._LastUpdated = System.Xml.XmlConvert.ToDateTime(values(5), XmlDateTimeSerializationMode.Utc)
            Me._PageIndex = Integer.Parse(values(6), LogSettings.DefaultCulture)
            Me._RenderFilters = Boolean.Parse(values(7))
            ' Reverses the EscapeDataString applied in ToString, restoring any commas or other
            ' escaped characters.
            Me._SearchString = Uri.UnescapeDataString(values(8))
            Me._SortAscending = Boolean.Parse(values(9))
            ' Enum.Parse takes the integer text written by ToString; empty or non-matching text
            ' raises ArgumentException.
            Me._SortBy = CType([Enum].Parse(GetType(EventSortOption), values(10)), EventSortOption)
            Me._EarliestDate = System.Xml.XmlConvert.ToDateTime(values(11), XmlDateTimeSerializationMode.Utc)
            Me._Store = CType([Enum].Parse(GetType(LogTargets), values(12)), LogTargets)
            Me._StoreName = Uri.UnescapeDataString(values(13))
            Me._TextOption = CType([Enum].Parse(GetType(TextFilterOptions), values(14)), TextFilterOptions)
            Me._Warnings = Boolean.Parse(values(15))
            Me._IsRegex = Boolean.Parse(values(16))
            Me._Heartbeats = Boolean.Parse(values(17))
            Me._TextIsMatch = Boolean.Parse(values(18))
        Catch ex1 As System.ArgumentException
            SetDefaultValues()
        Catch ex2 As System.FormatException
            SetDefaultValues()
        Catch ex3 As System.OverflowException
            SetDefaultValues()
        End Try

    End Sub

End Class
