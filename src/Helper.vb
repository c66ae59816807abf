Imports System.Web
Imports System.Web.UI.HtmlControls
Imports System.Web.Security
Imports System.Net
Imports System.Text
Imports System.Xml.Serialization
Imports System.IO

Friend NotInheritable Class Helper

    Private Sub New()
    End Sub

#Region " Properties "

    ''' <summary>
    ''' Returns Nothing outside a request context instead of throwing. Callers such as
    ''' CurrentLogViewer use the result without a check, so they need a live request.
    ''' </summary>
    Friend Shared ReadOnly Property CurrentRequest() As HttpRequest
        Get
            If HttpContext.Current IsNot Nothing AndAlso HttpContext.Current.Request IsNot Nothing Then
                Return HttpContext.Current.Request
            End If
            Return Nothing
        End Get
    End Property

#End Region

#Region " Methods "

    ''' <summary>
    ''' Builds an element such as a div with class "x" and the given inner markup. The class
    ''' attribute is left out when className is empty or Nothing, and html is assigned as raw
    ''' InnerHtml, not encoded.
    ''' </summary>
    Friend Shared Function CreateControl(ByVal tag As String, ByVal className As String, ByVal html As String) As HtmlGenericControl
        Dim control As New HtmlGenericControl(tag)
        If className <> String.Empty Then
            control.Attributes.Add("class", className)
        End If
        control.InnerHtml = html
        Return control
    End Function

    Private Shared ReadOnly Property LongString() As String
        Get
            Return _
              "PERTQUtleVZhbHVlPjxQPnRUYk5ROFdpUjM3L2Zjd0swMzR0R2RwWW1FMkNzejVLa3R3VmNlVlZDRlVQZ3BHUmpXZWFmUUdYQzlHelJtTHNZNndocWJMNXJlZkhwVDlQazc2Y3JkWXpyVHZKU1oxbExiemsrdUhuZXg4VGREOGRXOUdQcDNLWHF2RlNuTlowbTdXLzQ4dCt5OHkzbXZpc3VURWxQZTRlVDl3d29NN3hWQVhPaG14cjFoTT08L1A+PFE+bmdmVm54WjhhQmhEVzFMS29pZ2I2Nm5FbytjPTwvUT48Rz5wd2xiYm5rci9UZGhoSnBTUU5sb3pOMXRZZ0VDV2REODFyaGR2endNcXR0Nnd2Z1ZGWVB0Z29lQ0ZwRlVGclVYVXVYOXVuT01GNGN5bmFFeHZ5cTNiay9WMUhMbDU2eVRacTVoYUNYRUE0ajQ0SldSME5vSkRWZVJqb0FmRWQ5SlNUUjN5ZVExT3FIRHcxdDZucEl2bXVrT3RYcDJseFZIRkxmRWNsWGdOdWs9PC9HPjxZPktBOHRHMmo4WGNoTEJHbG84d2RpN3pFTXFQazJQMGRKTG5WV0tqVVd1TmRwQkdnOU5rTEpLZW42Y1ltMnRhWU5LZmlraXp2MHpWeUdYVWVtSzYxaXkwQ0x3SnBPZVZmb1VnVi9IU2dhaUc2NUdESUFaOUordFEyL2VDVldKcE1UV1J1WXFTQjdHVWtzVk53SVpkUE0wOTI0L3RjeFptZkJLQTNQYkY2VmZnUT08L1k+PEo+QUFBQUFTV09TWlQ1eno3dkxQN1hta1ZMTGZ6bXdiditsbmplYVQza2NJb0hjdENINVE3RERoa095U0d5R2JLTjFxNUZBQytxcS85ajRRVGdSRkxGVTFxd2FtS1p3S2YrQm1rVzhGeWk3R0phNWYyRUp4SFd0dFVsblhWUm1COU5UYTdqTUJVeXhxNnBlWXZ5OFVZM0hnPT08L0o+PFNlZWQ+T1I0ekpXb3ZPQ0dxMm9IZXVpOTd1Ykhra3BjPTwvU2VlZD48UGdlbkNvdW50ZXI+Tnc9PTwvUGdlbkNvdW50ZXI+PC9EU0FLZXlWYWx1ZT4="
        End Get
    End Property

    ''' <summary>
    ''' Decodes LongString from Base64 and reads the bytes as UTF-8. A malformed string would make
    ''' Convert.FromBase64String throw FormatException.
    ''' </summary>
    Friend Shared Function GetCigar() As String
        Dim returnBytes As Byte() = Convert.FromBase64String(LongString)
        Return Encoding.UTF8.GetString(returnBytes)
    End Function

    ''' <summary>
    ''' Inverse of UtcToDisplayDate. With the offset enabled it subtracts the configured minutes, so
    ''' 10:00 with a 120-minute offset gives 08:00. Otherwise it uses DateTime.ToUniversalTime.
    ''' </summary>
    Friend Shared Function DisplayToUtcDate(ByVal d As DateTime) As DateTime
        If LogSettings.OffsetTimeIsEnabled Then
            Return d.AddMinutes(-LogSettings.OffsetMinutes.TotalMinutes)
        End If
        Return d.ToUniversalTime
    End Function

    ''' <summary>
    ''' Every path lies under the app path, then App_Data, then the ApplicationRoot resource. For an
    ''' app path of "C:\site\", the trailing backslash is trimmed first, so LogFile ends
    ''' "...\Logs\EventLog.xml" with no doubled separator.
    ''' </summary>
    Friend Shared Function PathInfo(ByVal path As PathInfoTypes) As String

        Dim lastPart As String = String.Empty
        Dim appPath = HttpRuntime.AppDomainAppPath
        Dim root As String = appPath.TrimEnd(New Char() {"\"c}) & "\App_Data\" & My.Resources.ApplicationRoot

        ' An enum value not listed leaves lastPart empty, so the result is the root followed by a
        ' trailing backslash.
        Select Case path
            Case PathInfoTypes.LogFile
                lastPart = "Logs\EventLog.xml"
            Case PathInfoTypes.Resources
                lastPart = "Resources\TextResources.xml"
            Case PathInfoTypes.InfoPageDocument
                lastPart = "Resources\InfoPageResources.xml"
            Case PathInfoTypes.License
                lastPart = "license.lic"
            Case PathInfoTypes.Settings
                lastPart = "Resources\Settings.xml"
            Case PathInfoTypes.BackUpFile
                ' Keeps a {0} placeholder, so callers must String.Format this path before using
                ' it.
                lastPart = "Logs\EventLog_old_{0}.xml"
            Case PathInfoTypes.Logdirectory
                lastPart = "Logs"
            Case PathInfoTypes.SqLiteDbFile
                lastPart = "Logs\EventLog.sqlite"
            Case PathInfoTypes.RootDirectory
                ' Returns early so that no trailing backslash is appended to the root.
                Return root
        End Select

        Return root & "\" & lastPart

    End Function

    ''' <summary>
    ''' Resolves access in a fixed order. A disabled list or a loopback address gets local access
    ''' with High trust. Next comes the first matching role, then the first IP range containing the
    ''' address, then a matching token. Anything else gets None with Low trust.
    ''' </summary>
    Friend Shared Function CurrentLogViewer() As ViewerAccess
        If Not ViewerSettings.ViewersWithAccess.IsEnabled Then
            Return New ViewerAccess(AuthenticationType.IsLocal, TrustLevels.High, String.Empty)
        End If

        Dim remoteAddress = CurrentRequest.UserHostAddress
        Try
            ' Parse throws FormatException for text that is not an address and
            ' ArgumentNullException for Nothing. Both are caught below and fall through to the
            ' None/Low result.
            Dim address = IPAddress.Parse(remoteAddress)
            If IPAddress.IsLoopback(address) Then
                Return New ViewerAccess(AuthenticationType.IsLocal, TrustLevels.High, String.Empty)
            End If

            Dim roleViewers = ViewerSettings.ViewersWithAccess.FindAll(Function(p) p.UserType = AuthenticationType.RoleName)
            For Each role As ViewerAccess In roleViewers
                ' A role entry needs an authenticated request and the role manager enabled. The
                ' entry's Token is used as the role name.
                If CurrentRequest.IsAuthenticated AndAlso Roles.Enabled AndAlso Roles.IsUserInRole(role.Token) Then
                    Return role
                End If
            Next

            Dim ranges = ViewerSettings.ViewersWithAccess.FindAll(Function(p) p.UserType = AuthenticationType.IpRange)
            For Each item As ViewerAccess In ranges
                ' Each range entry's Token is parsed again for every request; IPRange maps
                ' "start-end" text to the two addresses.
                Dim range As New IPRange(item.Token)
                If IPTools.AddressIsInRange(range.StartAddress, range.EndAddress, address) Then
                    Return item
                End If
            Next

            Dim tokens = ViewerSettings.ViewersWithAccess.FindAll(Function(p) p.UserType = AuthenticationType.Token)
            For Each token As ViewerAccess In tokens
                ' UserToken reads the request again for each token entry compared.
                If token.Token = UserToken() Then
                    Return token
                End If
            Next
        Catch ex1 As ArgumentNullException
            ' eat argument exceptions
        Catch ex2 As FormatException
            ' eat format exceptions
        End Try

        Return New ViewerAccess(AuthenticationType.None, TrustLevels.Low, String.Empty)
    End Function

    ''' <summary>
    ''' With the offset enabled, adds OffsetMinutes to the UTC value, so 08:00 plus 120 minutes
    ''' shows 10:00. Otherwise it converts with DateTime.ToLocalTime.
    ''' </summary>
    Friend Shared Function UtcToDisplayDate(ByVal d As DateTime) As DateTime
        If LogSettings.OffsetTimeIsEnabled Then
            Return d.AddMinutes(LogSettings.OffsetMinutes.TotalMinutes)
        End If
        Return d.ToLocalTime
    End Function

    ''' <summary>
    ''' For POST it reads "token" from the form body, and for every other method from the query
    ''' string. The value is URL-decoded, and an empty string is returned when the field is absent.
    ''' The method check ignores case.
    ''' </summary>
    Friend Shared Function UserToken() As String
        Dim context = HttpContext.Current
        Dim tokenValue As String = String.Empty
        If context.Request.HttpMethod.ToUpperInvariant = "POST" Then
            Dim collection = context.Request.Form
            If collection("token") IsNot Nothing Then
                tokenValue = HttpUtility.UrlDecode(collection("token"))
            End If
        Else
            Dim collection = CurrentRequest.QueryString
            If collection IsNot Nothing AndAlso collection("token") IsNot Nothing Then
                tokenValue = HttpUtility.UrlDecode(collection("token"))
            End If
        End If
        Return tokenValue
    End Function

    ''' <summary>
    ''' Trims input so that input plus the truncation marker fits in max bytes under
    ''' Encoding.Default. Take max 100, a 10-byte marker and input plus marker at 120 bytes: max
    ''' becomes 90, characters are dropped from the end until input is at most 90 bytes, and the
    ''' marker is appended.
    ''' </summary>
    Friend Shared Function GetProperString(ByVal input As String, ByVal max As Integer) As String

        Dim currentLength = Encoding.Default.GetByteCount(input & My.Resources.EventMessageIsTruncated)

        ' Input that already fits together with the marker is returned unchanged, without the
        ' marker.
        If currentLength <= max Then Return input
        max = max - Encoding.Default.GetByteCount(My.Resources.EventMessageIsTruncated)
        Do While currentLength > max
            input = input.Substring(0, input.Length - 1)
            currentLength = Encoding.Default.GetByteCount(input)
        Loop

        Return input & My.Resources.EventMessageIsTruncated

    End Function

#End Region

End Class
